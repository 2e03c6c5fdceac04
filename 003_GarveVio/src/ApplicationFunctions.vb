' Drives an Excel instance over COM: finding or starting it, checking it still answers, running
' VBA macros by name with parsed arguments, finding a COM add-in, and bringing its window forward
' or hiding it. ApplicationRun splits a text command into a macro name and up to 30 arguments for
' Application.Run. When a logger is given it logs results and errors; without one it throws. The
' process helpers map a window handle to its owning process id through user32, so one Excel or
' PowerPoint instance can be killed, or all of them. ExcelCMD and GetXLSApplication set the thread
' culture to en-US around Excel work, and ExcelProcessingMode snapshots application settings so
' they can be switched off for bulk work and put back later.
Imports System.Globalization
Imports System.Runtime.InteropServices

Public Module ApplicationFunctions
#Region "Class Variables"

#End Region

#Region "Event Handlers"

#End Region

#Region "Procedures"

    ''' <summary>
    ''' Turns one text command into an Application.Run call on app, optionally qualifying the macro
    ''' with wb's name; results and failures go to log when it is given, otherwise failures are
    ''' thrown.
    ''' </summary>
    Public Sub ApplicationRun(command As String, app As Microsoft.Office.Interop.Excel.Application, Optional wb As Microsoft.Office.Interop.Excel.Workbook = Nothing, Optional log As GarveVio.AltaVel.HSLogger = Nothing)

        ' Comparing a string with Nothing in VB treats Nothing as an empty string, so a blank or
        ' all-space command returns without calling Excel.
        If command.Trim = Nothing Then
            Return
        End If
        'the application.run command evidently will not interpret Apostrophes which happen with workbooks that have spaces in their names
        Dim arg1 As Object = System.Reflection.Missing.Value
        ' Every argument slot starts as Missing.Value, which COM treats as an omitted optional
        ' argument, so slots beyond the parsed parameters are not passed as values to the 30 that
        ' Application.Run accepts.
        Dim arg2 As Object = System.Reflection.Missing.Value
        Dim arg3 As Object = System.Reflection.Missing.Value
        Dim arg4 As Object = System.Reflection.Missing.Value
        Dim arg5 As Object = System.Reflection.Missing.Value
        Dim arg6 As Object = System.Reflection.Missing.Value
        Dim arg7 As Object = System.Reflection.Missing.Value
        Dim arg8 As Object = System.Reflection.Missing.Value
        Dim arg9 As Object = System.Reflection.Missing.Value
        Dim arg10 As Object = System.Reflection.Missing.Value
        Dim arg11 As Object = System.Reflection.Missing.Value
        Dim arg12 As Object = System.Reflection.Missing.Value
        Dim arg13 As Object = System.Reflection.Missing.Value
        Dim arg14 As Object = System.Reflection.Missing.Value
        Dim arg15 As Object = System.Reflection.Missing.Value
        Dim arg16 As Object = System.Reflection.Missing.Value
        Dim arg17 As Object = System.Reflection.Missing.Value
        Dim arg18 As Object = System.Reflection.Missing.Value
        Dim arg19 As Object = System.Reflection.Missing.Value
        Dim arg20 As Object = System.Reflection.Missing.Value
        Dim arg21 As Object = System.Reflection.Missing.Value
        Dim arg22 As Object = System.Reflection.Missing.Value
        Dim arg23 As Object = System.Reflection.Missing.Value
        Dim arg24 As Object = System.Reflection.Missing.Value
        Dim arg25 As Object = System.Reflection.Missing.Value
        Dim arg26 As Object = System.Reflection.Missing.Value
        Dim arg27 As Object = System.Reflection.Missing.Value
        Dim arg28 As Object = System.Reflection.Missing.Value
        Dim arg29 As Object = System.Reflection.Missing.Value
        Dim arg30 As Object = System.Reflection.Missing.Value

        ' i stays -1 when there is nothing to split, meaning the whole command is the macro name
        ' with no arguments.
        Dim i As Integer = -1
        Try
            ' For a quoted workbook prefix, the split point is searched only after "'!", so spaces
            ' inside the workbook name do not end the macro name. Example: "'My Book.xlsm'!Macro
            ' a,b" gives command "'My Book.xlsm'!Macro" and parameters " a,b". A leading quote
            ' without "'!" falls through to the first-space split.
            If command.StartsWith("'") AndAlso command.Contains("'!") Then
                If command.Substring(InStr(command, "'!") + 1).Contains(" ") Then
                    ' InStr is 1-based while Substring is 0-based, so the position of "'!" plus
                    ' the space position inside the tail lands i on the 0-based index of that
                    ' space.
                    i = InStr(command.Substring(InStr(command, "'!") + 1), " ") + InStr(command, "'!")
                End If
            ElseIf command.Contains(" ") Then
                ' Unquoted example: "Macro a,b" has its first space at InStr position 6, so i is
                ' 5, giving command "Macro" and parameters " a,b". A command starting with a space
                ' gives i = 0 and an empty macro name, which the check further down skips.
                i = InStr(command, " ") - 1
            Else
                i = -1
            End If

            If i > -1 Then
                Dim parameters As String = command.Substring(i)
                command = command.Substring(0, i)
                Dim param As Object()
                ' The argument text is read as one comma-delimited record: commas split arguments,
                ' double quotes let an argument contain a comma, and every argument reaches the
                ' macro as a string.
                Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(New System.IO.StringReader(parameters))
                    parser.TextFieldType = FileIO.FieldType.Delimited
                    parser.SetDelimiters(",")
                    parser.HasFieldsEnclosedInQuotes = True
                    param = parser.ReadFields
                End Using

                ' Arguments map to the slots by position; any beyond the thirtieth are not passed.
                If param.Count > 0 Then arg1 = param(0)
                If param.Count > 1 Then arg2 = param(1)
                If param.Count > 2 Then arg3 = param(2)
                If param.Count > 3 Then arg4 = param(3)
                If param.Count > 4 Then arg5 = param(4)
                If param.Count > 5 Then arg6 = param(5)
                If param.Count > 6 Then arg7 = param(6)
                If param.Count > 7 Then arg8 = param(7)
                If param.Count > 8 Then arg9 = param(8)
                If param.Count > 9 Then arg10 = param(9)
                If param.Count > 10 Then arg11 = param(10)
                If param.Count > 11 Then arg12 = param(11)
                If param.Count > 12 Then arg13 = param(12)
                If param.Count > 13 Then arg14 = param(13)
                If param.Count > 14 Then arg15 = param(14)
                If param.Count > 15 Then arg16 = param(15)
                If param.Count > 16 Then arg17 = param(16)
                If param.Count > 17 Then arg18 = param(17)
                If param.Count > 18 Then arg19 = param(18)
                If param.Count > 19 Then arg20 = param(19)
                If param.Count > 20 Then arg21 = param(20)
                If param.Count > 21 Then arg22 = param(21)
                If param.Count > 22 Then arg23 = param(22)
                If param.Count > 23 Then arg24 = param(23)
                If param.Count > 24 Then arg25 = param(24)
                If param.Count > 25 Then arg26 = param(25)
                If param.Count > 26 Then arg27 = param(26)
                If param.Count > 27 Then arg28 = param(27)
                If param.Count > 28 Then arg29 = param(28)
                If param.Count > 29 Then arg30 = param(29)
            Else
                command = command
            End If
        Catch ex As Exception
            ' Without a logger a parse failure is thrown as a plain exception whose message is the
            ' command; with one it is logged and command is cleared so the run below is skipped.
            If IsNothing(log) Then
                Throw New Exception(command)
            Else
                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error parsing VBA code", ex, "command", command).Serialize, ex))
            End If
            command = Nothing
        End Try

        If Not command = Nothing Then

            ' Example: command "Macro" with a workbook named "Book 1.xlsm" becomes "'Book
            ' 1.xlsm'!Macro"; the quotes keep the space inside the name. With no workbook the name
            ' goes to Excel unqualified.
            If command.Contains("!") = False Then
                'if application.run command does not contain cell reference,
                'xlsdirect statement only referenced to workbook (Dateiname.xla). in this case, add workbook.name to
                'command string
                'so xlsdirect call gets proper file reference
                If Not IsNothing(wb) Then command = "'" & wb.Name & "'" & "!" & command
            End If

            Try
                ' The macro's return value is only logged; callers get nothing back.
                Dim r As Object = app.Run(command, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9, arg10, arg11, arg12, arg13, arg14, arg15, arg16, arg17, arg18, arg19, arg20, arg21, arg22, arg23, arg24, arg25, arg26, arg27, arg28, arg29, arg30)
                If Not IsNothing(log) Then
                    If IsNothing(r) Then
                        log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("VBA code run with no result (which is OK)", "command", command).Serialize))
                    Else
                        'so log an entry for debugging purposes
                        log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("VBA code run with result", "command", command, "result", r.ToString).Serialize))
                    End If
                End If
            Catch ex As Exception
                ' Run failures follow the same rule as parse failures: with no logger they are
                ' thrown as a bare exception carrying the command, otherwise logged and not
                ' raised.
                If IsNothing(log) Then
                    Throw New Exception(command)
                Else
                    log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error running VBA code", ex, "command", command).Serialize, ex))
                End If
            End Try
        End If
    End Sub

    Public Function IsXLSApplicationRunning() As Boolean
        ' Checks by process name only, so any running Excel process counts.
        IsXLSApplicationRunning = Process.GetProcessesByName("Excel").Length > 0
    End Function

    ''' <summary>
    ''' Clever way to get an Excel into the current context, regardless of whether there was one open already or not. 
    ''' </summary>
    ''' <returns>Microsoft.Office.Interop.Excel.Application</returns>
    Public Function GetXLSApplication() As Microsoft.Office.Interop.Excel.Application
        ' When an Excel process exists, GetObject attaches to the running instance; if none exists
        ' or attaching fails, a new instance is created. The thread culture is then set to en-US
        ' and stays set after return, unlike ExcelCMD, which restores it.
        Dim XLSAppNew As Boolean = False
        Dim XLS As Microsoft.Office.Interop.Excel.Application = Nothing
        Try
            If Process.GetProcessesByName("Excel").Length > 0 Then
                XLS = DirectCast(GetObject(, "Excel.Application"), Microsoft.Office.Interop.Excel.Application)
            Else
                XLSAppNew = True
            End If
        Catch ex As Exception
            XLSAppNew = True
        End Try
        If XLSAppNew Then
            XLS = New Microsoft.Office.Interop.Excel.Application
        End If
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Return XLS
    End Function

    ''' <summary>
    ''' Reads a property only to prove the COM object still answers; any failure, COM or not,
    ''' becomes ExcelRestartRequiredException and the original exception is dropped.
    ''' </summary>
    Public Sub AssertXLSIsRunning(WB As Microsoft.Office.Interop.Excel.Workbook)
        Try
            Dim test = WB.Name
        Catch ex As COMException
            Throw New ExcelRestartRequiredException()
        Catch ex As Exception
            Throw New ExcelRestartRequiredException()
        End Try
    End Sub

    ''' <summary>
    ''' Touches several properties, including the window handle and the window collection, so an
    ''' instance that answers some calls but not others is still reported as needing a restart.
    ''' </summary>
    Public Sub AssertXLSIsRunning(XLS As Microsoft.Office.Interop.Excel.Application)
        Try
            Dim test As Object = XLS.Hwnd
            test = XLS.Name
            test = XLS.Version
            test = XLS.Visible
            test = XLS.Windows.Count
        Catch ex As COMException
            Throw New ExcelRestartRequiredException()
        Catch ex As Exception
            Throw New ExcelRestartRequiredException()
        End Try
    End Sub

    Public Function GetVersion(XLS As Microsoft.Office.Interop.Excel.Application, log As GarveVio.AltaVel.HSLogger) As String
        Dim v As String = Nothing
        ' The Version read runs inside MiscFunctions.ReTryUntilSuccess with the logger; v stays
        ' Nothing unless the lambda completes.
        MiscFunctions.ReTryUntilSuccess(Sub()
                                            v = XLS.Version
                                        End Sub, log, 0, 10)
        Return v

    End Function

    ''' <summary>
    ''' Win32 call: the return value is the thread id, and the id of the process owning the window
    ''' is written to lpdwProcessId.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowThreadProcessId", SetLastError:=True)>
    Private Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function

    Public Function GetWindowThreadProcessId(hwnd As Integer) As Integer
        ' The function's own name is passed ByRef as the out argument, so the implicit return
        ' value is the process id, not the thread id; the call binds to the private declaration
        ' because its first argument is an IntPtr.
        GetWindowThreadProcessId(New IntPtr(hwnd), GetWindowThreadProcessId)
    End Function

    Public Sub KillExcel(Optional hwnd As Integer = -1)
        ' -1 kills every Excel process; any other value kills only the process that owns that
        ' window handle.
        KillProcessByName("Excel", hwnd)
    End Sub

    Public Sub KillPowerPoint(Optional hwnd As Integer = -1)
        ' Matches processes named PowerPnt, with the same hwnd rule as KillExcel.
        KillProcessByName("PowerPnt", hwnd)
    End Sub

    ''' <summary>
    ''' Kill a process, or all of them. 
    ''' </summary>
    ''' <param name="processName">Required: Name of process to kill</param>
    ''' <param name="hwnd">Optional, default -1. Hwnd of specific instance to kill. If not specified or specified as -1, all instances will be killed.</param>
    Public Sub KillProcessByName(processName As String, Optional hwnd As Integer = -1)
        ' Process names are matched without the .exe extension.
        Dim p() As Process = Process.GetProcessesByName(processName)
        Dim procid As Integer
        For Each proc As Process In p
            If hwnd = -1 Then
                proc.Kill()
            Else
                ' The window handle is resolved to its owning process id on each pass, and only
                ' the process with that id is killed.
                GetWindowThreadProcessId(New IntPtr(hwnd), procid)
                If proc.Id = procid Then
                    proc.Kill()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' General purpose excel call wrapper with return value
    ''' </summary>
    ''' <typeparam name="T">Object type to be returned. Any object and primitive will work</typeparam>
    ''' <param name="f">Dim f as func(of ?) = sub() xls.&lt;command&gt;</param>
    ''' <returns>As requested by T</returns>
    ''' <remarks>Use ExcelCMD safely from any context. ExcelCMD sets the culture to en-US in the current context
    ''' for the duration of the call</remarks>
    Public Function ExcelCMD(Of T)(ByVal f As Func(Of T)) As T
        ' The caller's culture is saved and put back after f returns, so en-US applies only while
        ' f runs.
        Dim oldci As CultureInfo
        oldci = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        ExcelCMD = f.Invoke
        System.Threading.Thread.CurrentThread.CurrentCulture = oldci
    End Function

    ''' <summary>
    ''' General purpose excel call wrapper with no return value
    ''' </summary>
    ''' <param name="f">Dim f as action = sub() xls.&lt;command&gt;</param>
    ''' <remarks>Use as above.</remarks>
    Public Sub ExcelCMD(ByRef f As Action)
        ' Same culture switch as the Func overload, for calls that return nothing.
        Dim oldci As CultureInfo
        oldci = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        f.Invoke()
        System.Threading.Thread.CurrentThread.CurrentCulture = oldci
    End Sub

    Public Function GetXLSComAddin(xls As Microsoft.Office.Interop.Excel.Application, name As String, ByRef log As GarveVio.AltaVel.HSLogger) As Microsoft.Office.Core.COMAddIn
        GetXLSComAddin = Nothing
        Try
            Dim addins As Microsoft.Office.Core.COMAddIns = xls.COMAddIns
            Dim c As Integer = addins.Count
            ' Office COM collections are 1-based, hence the loop from 1 to Count.
            For i As Integer = 1 To c
                Dim a As Microsoft.Office.Core.COMAddIn = addins.Item(i)
                ' The first add-in whose ProgId equals name is returned without being released, so
                ' the caller owns that COM reference; each non-matching item is released at once.
                If a.ProgId = name Then
                    GetXLSComAddin = a
                    Exit For
                Else
                    MarshalHelper.Release(a)
                    a = Nothing
                End If
            Next
            ' The collection is released after the loop, whether or not a match was found.
            MarshalHelper.Release(addins)
            addins = Nothing
        Catch ex As COMException
            ' On failure the error is logged and the function returns whatever was assigned before
            ' the failure, Nothing if no match had been found yet.
            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error retrieving COM addin", ex, "name", name).Serialize, ex))
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error retrieving COM addin", ex, "name", name).Serialize, ex))
        End Try
    End Function

    Public Sub HideExcelApplication(excelApplication As Microsoft.Office.Interop.Excel.Application)
        ' Acts on the application's main window handle, passing 0 as the show command to
        ' WindowCalls.ShowWindow.
        WindowCalls.ShowWindow(CType(excelApplication.Hwnd, IntPtr), 0)
    End Sub
    ''' <summary>
    ''' Calls AppActivate(xls.Process.id) in a way that works.
    ''' </summary>
    ''' <param name="xls">Running instance of Excel</param>
    ''' <returns>True when successful</returns>
    Public Function AppActivateWrapper(xls As Microsoft.Office.Interop.Excel.Application) As Boolean
        Try
            Dim winhandle = CType(xls.Hwnd, IntPtr)
            ' A minimized active window is first shown with command 1; BringWindowToTop is then
            ' applied to the application's main window handle.
            If xls.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized Then
                WindowCalls.ShowWindow(winhandle, 1)
            End If
            WindowCalls.BringWindowToTop(winhandle)
            Return True
        Catch ex As Exception
            ' Any exception, including one from reading ActiveWindow, is reported as False instead
            ' of being raised.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls AppActivate(xls.Process.id) in a way that works.
    ''' </summary>
    ''' <param name="wb">Running instance of Excel Workbook</param>
    ''' <returns>True when successful</returns>
    Public Function AppActivateWrapper(wb As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        ' Delegates to the application that owns the workbook.
        Return AppActivateWrapper(wb.Application)
    End Function

    ''' <summary>
    ''' Detects cell edit mode by trying to toggle Interactive. When Interactive is already False,
    ''' no test is made and the function returns its default value, False.
    ''' </summary>
    Public Function IsEditing(app As Microsoft.Office.Interop.Excel.Application) As Boolean
        'As per approved answer on this thread: https://stackoverflow.com/questions/26706929/excel-check-if-cell-is-in-edit-mode-in-options-edit/26709578#26709578
        'https://stackoverflow.com/questions/26706929/excel-check-if-cell-is-in-edit-mode-in-options-edit/14301147#14301147
        'Implementation taken from there latest edit
        ' Test if this app is waiting to handle a OLE Message
        If app.Interactive = True Then
            Try
                ' Setting False then True leaves Interactive as it was whenever the toggle
                ' succeeds.
                app.Interactive = False
                app.Interactive = True
            Catch e As System.Exception
                'if app.interactive cannot be set to false --> is editing
                Return True
            End Try
            Return False
        End If
    End Function

#End Region

#Region "Functions"

#End Region

    ''' <summary>
    ''' Captures ScreenUpdating, EnableEvents, Calculation and DisplayAlerts at construction.
    ''' Disable and Enable force fixed values, while Restore and the Restore* methods write back the
    ''' captured ones, so the object must be built before any of these settings change.
    ''' </summary>
    Public Class ExcelProcessingMode
        Private ReadOnly _ScreenUpdating As Boolean
        Private ReadOnly _EnableEvents As Boolean
        Private ReadOnly _Calculation As Microsoft.Office.Interop.Excel.XlCalculation
        Private ReadOnly _DisplayAlerts As Boolean
        ''' <summary>
        ''' The same application the snapshot was read from; every method acts on it.
        ''' </summary>
        Private _app As Microsoft.Office.Interop.Excel.Application

        Public Sub New(ByRef app As Microsoft.Office.Interop.Excel.Application)
            _ScreenUpdating = app.ScreenUpdating
            _EnableEvents = app.EnableEvents
            _Calculation = app.Calculation
            _DisplayAlerts = app.DisplayAlerts
            _app = app
        End Sub

        Public Sub Disable()
            ' Events are turned off first, so the remaining changes are made with events already
            ' off; calculation stays manual until Enable or Restore.
            _app.EnableEvents = False
            _app.ScreenUpdating = False
            _app.DisplayAlerts = False
            _app.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationManual
        End Sub

        Public Sub Enable()
            ' Enable switches every setting on regardless of the captured state; Restore returns
            ' to what was there before.
            _app.EnableEvents = True
            _app.ScreenUpdating = True
            _app.DisplayAlerts = True
            _app.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic
        End Sub

        Public Sub Restore()
            ' Writes back the values captured by the constructor, not those from before the most
            ' recent Disable call.
            _app.ScreenUpdating = _ScreenUpdating
            _app.EnableEvents = _EnableEvents
            _app.Calculation = _Calculation
            _app.DisplayAlerts = _DisplayAlerts
        End Sub

        ''' <summary>
        ''' The per-setting methods change events or screen updating on their own, and their
        ''' Restore* counterparts return just that setting to its captured value.
        ''' </summary>
        Public Sub DisableEvents()
            _app.EnableEvents = False
        End Sub

        Public Sub EnableEvents()
            _app.EnableEvents = True
        End Sub

        Public Sub RestoreEvents()
            _app.EnableEvents = _EnableEvents
        End Sub

        Public Sub DisableScreenUpdating()
            _app.ScreenUpdating = False
        End Sub

        Public Sub EnableScreenUpdating()
            _app.ScreenUpdating = True
        End Sub

        Public Sub RestoreScreenUpdating()
            _app.ScreenUpdating = _ScreenUpdating
        End Sub
    End Class

End Module
