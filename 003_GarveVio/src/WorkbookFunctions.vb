Imports EXCELINTEROP = Microsoft.Office.Interop.Excel

Public Module WorkbookFunctions
    ''' <summary>
    ''' Returns True if worksheet sheetName exists in workbook wb otherwise false.
    ''' </summary>
    ''' <param name="wb">Microsoft.Office.Interop.Excel.Workbook</param>
    ''' <param name="sheetName">String</param>
    ''' <returns>Returns </returns>
    ''' <remarks></remarks>
    Public Function WorksheetExists(wb As EXCELINTEROP.Workbook,
                                    sheetName As String) As Boolean
        ' A missing workbook is reported as no sheet rather than raising.
        If IsNothing(wb) Then Return False

        Dim sheets As EXCELINTEROP.Sheets
        Dim obj As Object
        ' Only worksheets are searched, so a chart sheet with that name yields False.
        sheets = wb.Worksheets
        obj = Nothing
        Try
            ' Item throws when the name is absent; the catches leave obj as Nothing, which
            ' means False.
            obj = sheets.Item(sheetName)
        Catch ex2 As System.Runtime.InteropServices.COMException

        Catch ex As Exception

        End Try

        If obj Is Nothing Then
            WorksheetExists = False
        Else
            WorksheetExists = True
        End If

        MarshalHelper.Release(sheets)
        MarshalHelper.Release(obj)
    End Function

    Public Function ChartsheetExists(wb As EXCELINTEROP.Workbook,
                               chartName As String) As Boolean
        If IsNothing(wb) Then Return False

        Dim charts As EXCELINTEROP.Sheets
        Dim obj As Object
        charts = wb.Charts
        obj = Nothing
        Try
            ' Only chart sheets are searched, so a worksheet with that name yields False.
            obj = charts.Item(chartName)
        Catch ex2 As System.Runtime.InteropServices.COMException

        Catch ex As Exception

        End Try

        Dim exists As Boolean = Not obj Is Nothing
        MarshalHelper.Release(charts)
        MarshalHelper.Release(obj)
        If Not exists Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Sub SetAllWorksheetsEnableCalculation(wb As EXCELINTEROP.Workbook,
                                                 enabled As Boolean)
        ' Errors are swallowed; sheets after the first failure keep their old setting.
        Try
            Dim xlsSheets As EXCELINTEROP.Sheets = wb.Worksheets
            For idx As Integer = 1 To xlsSheets.Count
                DirectCast(xlsSheets(idx), EXCELINTEROP.Worksheet).EnableCalculation = enabled
            Next
        Catch ex2 As System.Runtime.InteropServices.COMException

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' If the path is rooted in the filesystem already, the original path will be included into the resulting path.
    ''' </summary>
    ''' <param name="wb"></param>
    ''' <param name="filePath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRootedFilePath(wb As EXCELINTEROP.Workbook, filePath As String) As String
        ' Without a workbook there is no base folder, so Nothing is returned.
        If IsNothing(wb) Then Return Nothing
        Try
            ' Rooted paths pass through unchanged; relative ones are placed under the
            ' workbook's folder.
            If Not IO.Path.IsPathRooted(filePath) Then
                Dim xlsApp As EXCELINTEROP.Application = wb.Application
                ' Doubled separators are collapsed, except a leading share prefix, e.g. "C:\Data" and "out.csv" give
                ' "C:\Data\out.csv". An unsaved workbook has an empty Path, giving "\out.csv".
                filePath = Replace(wb.Path + xlsApp.PathSeparator + filePath, xlsApp.PathSeparator + xlsApp.PathSeparator, xlsApp.PathSeparator)
                If wb.Path.StartsWith(xlsApp.PathSeparator + xlsApp.PathSeparator) Then filePath = xlsApp.PathSeparator + filePath
                MarshalHelper.Release(xlsApp)
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return filePath
    End Function

#Region "Workbook Functions"
#Region "OpenWorkbook"
    ''' <summary>
    ''' Returns true if workbook is open in the specified instance of xls, always uses the filename and grabs any workbook regardless of directory.
    ''' </summary>
    ''' <param name="xls">The xls ojb to look into.</param>
    ''' <param name="wbName">The workbook names to search for.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsWorkbookOpen(ByRef xls As EXCELINTEROP.Application, wbName As String) As Boolean
        If IsNothing(xls) Then Throw New ArgumentNullException("xls")
        ' In VB, comparing to Nothing is also true for an empty string, so both are rejected.
        If wbName = Nothing Then Throw New ArgumentNullException("wbName")
        Try
            ' Any lookup error counts as not open.
            Return Not IsNothing(GetWorkbookByName(xls, wbName))
        Catch

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns a workbook object if the open instance of excel has the workbook open.  Always uses the filename and grabs any workbook regardless of directory.
    ''' </summary>
    ''' <param name="xls">The xls instance.</param>
    ''' <param name="wbName">the specified workbook name to search for.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWorkbookByName(ByRef xls As EXCELINTEROP.Application, wbName As String) As EXCELINTEROP.Workbook
        If IsNothing(xls) Then Throw New ArgumentNullException("xls")
        If wbName = Nothing Then Throw New ArgumentNullException("wbName")
        Dim xlsWorkbook As EXCELINTEROP.Workbook = Nothing

        Try
            Dim xlsWorkbooks As EXCELINTEROP.Workbooks = xls.Workbooks

            ' Stops at the first exact name match. Workbook names carry no folder, so the
            ' directory is ignored.
            For xlsIndex As Integer = 1 To xlsWorkbooks.Count
                xlsWorkbook = xlsWorkbooks(xlsIndex)

                If xlsWorkbook.Name = wbName Then
                    Exit For
                End If
                ' Non-matching workbooks are released before the next one is fetched.
                MarshalHelper.Release(xlsWorkbook)
                xlsWorkbook = Nothing
            Next
            MarshalHelper.Release(xlsWorkbooks)
        Catch ex As Runtime.InteropServices.COMException

        Catch ex As Exception

        End Try

        ' A found workbook is returned unreleased for the caller to own.
        Return xlsWorkbook
    End Function

    Public Function GetWorkbookFromRunningXls(ByRef xls As EXCELINTEROP.Application, path As String) As EXCELINTEROP.Workbook
        If IsNothing(xls) Then Throw New ArgumentNullException("xls")
        If path = Nothing Then Throw New ArgumentNullException("path")
        ' The thread culture becomes en-US and stays so for later work on this thread.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
        ' Only the file name is matched, so a workbook with that name from another folder is
        ' returned too.
        Dim fileName As String = System.IO.Path.GetFileName(path)
        Dim xlsWorkbook As EXCELINTEROP.Workbook = GetWorkbookByName(xls, fileName)

        If Not IsNothing(xlsWorkbook) Then
            Dim xlsApp As EXCELINTEROP.Windows = xlsWorkbook.Windows
            Dim xlsWnd As EXCELINTEROP.Window = Nothing
            Try
                ' Failing to reach or show the first window is reported as needing an
                ' application restart.
                xlsWnd = xlsApp(1)
                xlsWnd.Visible = True
            Catch ex As Exception
                Throw New ExcelRestartRequiredException
            Finally
                MarshalHelper.Release(xlsWnd)
                MarshalHelper.Release(xlsApp)
            End Try
        End If

        Return xlsWorkbook
    End Function

    Public Function GetWorkbookFromFile(ByRef xls As EXCELINTEROP.Application, path As String) As EXCELINTEROP.Workbook
        If IsNothing(xls) Then Throw New ArgumentNullException("xls")
        If path = Nothing Then Throw New ArgumentNullException("path")
        Dim xlsWorkbook As EXCELINTEROP.Workbook = Nothing
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
        ' A missing file gives Nothing rather than an exception; Open errors are swallowed the
        ' same way.
        If IO.File.Exists(path) AndAlso Not IsNothing(xls) Then
            Dim xlsWbs As EXCELINTEROP.Workbooks = Nothing
            Try
                xlsWbs = xls.Workbooks
                xlsWorkbook = xlsWbs.Open(path)
            Catch exC As System.Runtime.InteropServices.COMException

            Catch exG As Exception

            Finally
                MarshalHelper.Release(xlsWbs)
            End Try
        End If

        'Make sure we have the focus
        If Not IsNothing(xlsWorkbook) Then
            Dim xlsWnds As EXCELINTEROP.Windows = xlsWorkbook.Windows
            ' A workbook may have no windows, and index 1 would then fail.
            If xlsWnds.Count > 0 Then
                Dim xlsWnd As EXCELINTEROP.Window = xlsWnds(1)
                xlsWnd.Visible = True
                MarshalHelper.Release(xlsWnd)
            End If
            MarshalHelper.Release(xlsWnds)
        End If

        Return xlsWorkbook
    End Function

    ''' <summary>
    ''' Returns all workbooks currently accessible by active xls (opened in running xls.)
    ''' </summary>
    ''' <param name="xls"></param>
    ''' <param name="needsToBeVisible"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOpenWorkbookNames(xls As EXCELINTEROP.Application, needsToBeVisible As Boolean) As List(Of String)
        ' Nothing as ignoreName excludes no workbook by name.
        Return GetOpenWorkbookNames(xls, Nothing, needsToBeVisible)
    End Function

    ''' <summary>
    ''' Returns all workbooks currently accessible by active xls (opened in running xls.)
    ''' </summary>
    ''' <param name="xls"></param>
    ''' <param name="needsToBeVisible"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOpenWorkbookNames(xls As EXCELINTEROP.Application, ignoreName As String, needsToBeVisible As Boolean) As List(Of String)
        If IsNothing(xls) Then Throw New ArgumentNullException("xls")
        If IsNothing(needsToBeVisible) Then Throw New ArgumentNullException("needToBeVisible")
        ApplicationFunctions.AssertXLSIsRunning(xls)
        Dim xlsWbs As EXCELINTEROP.Workbooks = xls.Workbooks
        Dim xlsWbname As New List(Of String)

        For xlsIndex = 1 To xlsWbs.Count
            Dim xlsWb As EXCELINTEROP.Workbook = xlsWbs(xlsIndex)
            Dim xlsWindows As EXCELINTEROP.Windows = xlsWb.Windows

            ' Workbooks without a window are never listed.
            If xlsWindows.Count > 0 Then
                Dim xlsWnd As EXCELINTEROP.Window = xlsWindows(1)

                ' Add-ins are never listed.
                If Not xlsWb.IsAddin Then
                    ' With needsToBeVisible False, workbooks whose first window is hidden are
                    ' listed too.
                    If xlsWnd.Visible OrElse Not needsToBeVisible Then
                        ' Personal macro workbooks in an XLSTART folder are left out. FullName
                        ' is upper-cased so the suffix match ignores case, and each extension
                        ' needs its own check.
                        If xlsWb.Name <> ignoreName AndAlso
                        Not xlsWb.FullName.ToUpper.EndsWith(System.IO.Path.DirectorySeparatorChar + "XLSTART" + System.IO.Path.DirectorySeparatorChar + "PERSONAL.XLSM") AndAlso
                        Not xlsWb.FullName.ToUpper.EndsWith(System.IO.Path.DirectorySeparatorChar + "XLSTART" + System.IO.Path.DirectorySeparatorChar + "PERSONAL.XLSB") AndAlso
                        Not xlsWb.FullName.ToUpper.EndsWith(System.IO.Path.DirectorySeparatorChar + "XLSTART" + System.IO.Path.DirectorySeparatorChar + "PERSONAL.XLS") Then
                            xlsWbname.Add(xlsWb.Name)
                        End If
                    End If
                End If

                MarshalHelper.Release(xlsWnd)
            End If

            MarshalHelper.Release(xlsWindows)
        Next

        MarshalHelper.Release(xlsWbs)
        Return xlsWbname
    End Function
#End Region
#End Region
End Module
