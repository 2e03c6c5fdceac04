''' <summary>
''' The add-in: the host loads it with PowerPoint's Application and hands out its automation object
''' (SlideFabAPI) to other programs.
''' </summary>
Public Class ThisAddIn

    ''' <summary>
    ''' The add-in's one licence state, handed on to each window's panes and to the make window.
    ''' </summary>
    Public ReadOnly Property LicenseValidation As New LicenseValidation

    ''' <summary>
    ''' One set of task panes per presentation window, by the window's handle.
    ''' </summary>
    Friend ReadOnly Property SlideFabTaskPaneInstances As New Dictionary(Of Integer, SlideFabTaskPaneInstance)

    ''' <summary>
    ''' File names of the workbooks the user had open before SlideFab linked them.
    ''' </summary>
    Friend ReadOnly Property WorkbooksAlreadyOpened As New HashSet(Of String)

    Private m_Log As GarveVio.AltaVel.HSLogger

    Private Sub ThisAddIn_Startup() Handles Me.Startup
        ' Every logger, the API's "SlideFab2" among them, writes to the file HSLogger.GetLog reads.
        Dim appender As New log4net.Appender.FileAppender With {
            .File = IO.Path.Combine(IO.Path.GetTempPath(), "SlideFab.log"),
            .Layout = New log4net.Layout.PatternLayout("%date %-5level %logger - %message%newline")}
        appender.ActivateOptions()
        log4net.Config.BasicConfigurator.Configure(appender)
        m_Log = New GarveVio.AltaVel.HSLogger(log4net.LogManager.GetLogger("SlideFab2"))
        ' A window already open gets its panes as if it had just been activated.
        If Application.Presentations.Cast(Of PowerPoint.Presentation).Any(Function(p) p.Windows.Count > 0) Then
            Application_WindowActivate(Application.ActiveWindow.Presentation, Application.ActiveWindow)
        Else
            RefreshRibbon()
        End If
    End Sub

    ''' <summary>
    ''' The ribbon reads its labels as it loads, before Startup, so the saved language is set first.
    ''' </summary>
    Protected Overrides Function CreateRibbonObjects() As Microsoft.Office.Tools.Ribbon.RibbonBase()
        Threading.Thread.CurrentThread.CurrentUICulture = Globalization.CultureInfo.GetCultureInfo(My.Settings.Locale)
        Return {New SlideFabRibbon()}
    End Function

    Friend Function Version() As String
        Return My.Application.Info.Version.ToString()
    End Function

#Region "Windows and ribbon"

    ''' <summary>
    ''' Task panes attach to the active window, so a window gets its panes the first time it is
    ''' active. The one ribbon then shows that window's state.
    ''' </summary>
    Private Sub Application_WindowActivate(Pres As PowerPoint.Presentation, Wn As PowerPoint.DocumentWindow) Handles Application.WindowActivate
        If Not SlideFabTaskPaneInstances.ContainsKey(Wn.HWND) Then
            SlideFabControls.Notifications.LicenseSetupWindowCallback = Sub() ShowLicenseSetup(False)
            SlideFabTaskPaneInstances.Add(Wn.HWND, New SlideFabTaskPaneInstance(My.Settings.Locale, Pres, Wn.HWND, LicenseValidation, m_Log))
        End If
        RefreshRibbon()
    End Sub

    ''' <summary>
    ''' A closed presentation's windows lose their panes and their range checks.
    ''' </summary>
    Private Sub Application_PresentationCloseFinal(Pres As PowerPoint.Presentation) Handles Application.PresentationCloseFinal
        For Each hwnd In SlideFabTaskPaneInstances.Where(Function(i) i.Value.Pres Is Pres).Select(Function(i) i.Key).ToList()
            With SlideFabTaskPaneInstances(hwnd)
                .StopRangeValidityCheck()
                For Each pane In { .PaneSlidesShapes, .PaneAutomation, .PaneAdvanced, .PanePreflight}
                    CustomTaskPanes.Remove(pane)
                Next
            End With
            SlideFabTaskPaneInstances.Remove(hwnd)
        Next
        If SlideFabTaskPaneInstances.Count = 0 Then RefreshRibbon()
    End Sub

    ''' <summary>
    ''' The slide link pane follows the selection: shapes (or the shape whose text is edited) and
    ''' the slide they are on, or the selected slides.
    ''' </summary>
    Private Sub Application_WindowSelectionChange(Sel As PowerPoint.Selection) Handles Application.WindowSelectionChange
        Dim tpi As SlideFabTaskPaneInstance = Nothing
        If Not SlideFabTaskPaneInstances.TryGetValue(Application.ActiveWindow.HWND, tpi) Then Exit Sub
        tpi.SS.ActiveShapes = If(Sel.Type = PowerPoint.PpSelectionType.ppSelectionShapes OrElse Sel.Type = PowerPoint.PpSelectionType.ppSelectionText, Sel.ShapeRange, Nothing)
        tpi.SS.ActiveSlides = If(Sel.Type = PowerPoint.PpSelectionType.ppSelectionNone, Nothing, Sel.SlideRange)
    End Sub

    ''' <summary>
    ''' Shows the active window's state on the one ribbon: its panes, its workbook and its
    ''' open-automatically flag. Without a window that has panes, the window's controls are off.
    ''' </summary>
    Friend Sub RefreshRibbon()
        If SlideFabTaskPaneInstances.Count > 0 AndAlso SlideFabTaskPaneInstances.ContainsKey(Application.ActiveWindow.HWND) Then
            ShowActiveWindowOnRibbon()
        Else
            Globals.Ribbons.SlideFabRibbon.SBExcelSelect_SetReady()
            Globals.Ribbons.SlideFabRibbon.Disable()
        End If
    End Sub

    ''' <summary>
    ''' Apart from RefreshRibbon, so that a start without windows loads no pane type (WPF).
    ''' </summary>
    Private Sub ShowActiveWindowOnRibbon()
        Dim tpi As SlideFabTaskPaneInstance = SlideFabTaskPaneInstances(Application.ActiveWindow.HWND)
        With Globals.Ribbons.SlideFabRibbon
            .TBSlidesShapes.Checked = tpi.PaneSlidesShapes.Visible
            .TBAutomation.Checked = tpi.PaneAutomation.Visible
            .TBAdvanced.Checked = tpi.PaneAdvanced.Visible
            .TBPreflight.Checked = tpi.PanePreflight.Visible
            .CBOpenExcelFileAutomatically.Checked = True.ToString() = GarveVio.PowerpointFunctions.ReadTag(tpi.Pres, "SLIDEFAB_OPENEXCELSOURCEAUTOMATICALLY")
            .Enable()
        End With
        tpi.ShowExcelRibbonState()
        tpi.SetCaption()
    End Sub

    Friend Sub RefreshLocale()
        If SlideFabTaskPaneInstances.Count > 0 Then RemakePanesInLocale()
    End Sub

    ''' <summary>
    ''' Panes are remade on the active window, so each window is active while its panes are remade.
    ''' Apart from RefreshLocale, so that a switch without windows loads no pane type (WPF).
    ''' </summary>
    Private Sub RemakePanesInLocale()
        Dim active As PowerPoint.DocumentWindow = Application.ActiveWindow
        For Each wn In Application.Presentations.Cast(Of PowerPoint.Presentation).SelectMany(Function(p) p.Windows.Cast(Of PowerPoint.DocumentWindow)).ToList()
            If SlideFabTaskPaneInstances.ContainsKey(wn.HWND) Then
                wn.Activate()
                SlideFabTaskPaneInstances(wn.HWND).SetLocale(My.Settings.Locale)
            End If
        Next
        active.Activate()
    End Sub

    Friend Sub ShowLicenseSetup(hideWhenValidated As Boolean)
        Dim licenseSetup As New SlideFabControls.LicenseSetupWindow(My.Settings.Locale, hideWhenValidated) With {
            .ActivateLicenseFunction = Function(key As String, quiet As Boolean) LicenseValidation.ActivateLicense(key),
            .DeActivateLicenseFunction = Function(key As String, quiet As Boolean) LicenseValidation.DeactivateLicense(key, quiet)}
        licenseSetup.ShowDialog()
    End Sub

#End Region

#Region "Excel broker"
    ' Excel instances are found by their main windows (class XLMAIN), front-most first, and reached
    ' through a workbook window's object model. No instance is kept, since callers release what
    ' they get; instances are remembered by their window handles.

    Private ReadOnly m_XlsStartedBySlideFab As New HashSet(Of Integer)
    Private ReadOnly m_XlsWatched As New HashSet(Of Integer)

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function FindWindowEx(parent As IntPtr, childAfter As IntPtr, className As String, windowName As String) As IntPtr
    End Function

    <DllImport("oleacc.dll")>
    Private Shared Function AccessibleObjectFromWindow(hwnd As IntPtr, objectId As UInteger, ByRef riid As Guid, <MarshalAs(UnmanagedType.IDispatch)> ByRef ppvObject As Object) As Integer
    End Function

    Private Shared Iterator Function ExcelWindows() As IEnumerable(Of Integer)
        Dim hwnd As IntPtr = FindWindowEx(IntPtr.Zero, IntPtr.Zero, "XLMAIN", Nothing)
        While hwnd <> IntPtr.Zero
            Yield hwnd.ToInt32()
            hwnd = FindWindowEx(IntPtr.Zero, hwnd, "XLMAIN", Nothing)
        End While
    End Function

    Friend Function IsXlsRunning() As Boolean
        Return GarveVio.ApplicationFunctions.IsXLSApplicationRunning()
    End Function

    ''' <summary>
    ''' The Excel with this main window, or Nothing when it shows no workbook to reach it by.
    ''' </summary>
    Friend Function GetXLSForHwnd(hwnd As Integer) As Excel.Application
        Dim book As IntPtr = FindWindowEx(FindWindowEx(New IntPtr(hwnd), IntPtr.Zero, "XLDESK", Nothing), IntPtr.Zero, "EXCEL7", Nothing)
        Dim window As Object = Nothing
        ' OBJID_NATIVEOM as IDispatch: the workbook window as Excel's object model has it.
        If book = IntPtr.Zero OrElse AccessibleObjectFromWindow(book, &HFFFFFFF0UI, New Guid("00020400-0000-0000-C000-000000000046"), window) <> 0 Then Return Nothing
        Return Watched(DirectCast(window, Excel.Window).Application)
    End Function

    ''' <summary>
    ''' The Excel that has a workbook of this file name open, or Nothing.
    ''' </summary>
    Friend Function GetActiveXls(fileName As String) As Excel.Application
        For Each hwnd In ExcelWindows()
            Dim xls As Excel.Application = GetXLSForHwnd(hwnd)
            If xls IsNot Nothing AndAlso xls.Workbooks.Cast(Of Excel.Workbook).Any(Function(wb) String.Equals(wb.Name, fileName, StringComparison.OrdinalIgnoreCase)) Then Return xls
            GarveVio.MarshalHelper.Release(xls)
        Next
        Return Nothing
    End Function

    Friend Function WorkbookIsOpen(fileName As String) As Boolean
        Dim xls As Excel.Application = GetActiveXls(fileName)
        Dim found As Boolean = xls IsNot Nothing
        GarveVio.MarshalHelper.Release(xls)
        Return found
    End Function

    ''' <summary>
    ''' An Excel SlideFab started that still runs, else the front-most Excel; Nothing without one.
    ''' </summary>
    Friend Function GetUsedXls() As Excel.Application
        For Each hwnd In m_XlsStartedBySlideFab.Intersect(ExcelWindows()).Concat(ExcelWindows())
            Dim xls As Excel.Application = GetXLSForHwnd(hwnd)
            If xls IsNot Nothing Then Return xls
        Next
        Return Nothing
    End Function

    Friend Function GetNewXLs() As Excel.Application
        Return Watched(New Excel.Application)
    End Function

    Friend Sub MarkXlsAsStartedBySlideFab(xls As Excel.Application)
        m_XlsStartedBySlideFab.Add(xls.Hwnd)
    End Sub

    ''' <summary>
    ''' Each Excel handed out tells the add-in, once hooked, when one of its workbooks closes.
    ''' </summary>
    Private Function Watched(xls As Excel.Application) As Excel.Application
        If m_XlsWatched.Add(xls.Hwnd) Then AddHandler xls.WorkbookBeforeClose, AddressOf Xls_WorkbookBeforeClose
        Return xls
    End Function

    ''' <summary>
    ''' The windows whose source workbook closes stop their range check and forget the workbook.
    ''' </summary>
    Private Sub Xls_WorkbookBeforeClose(Wb As Excel.Workbook, ByRef Cancel As Boolean)
        Dim name As String = Wb.Name
        For Each tpi In SlideFabTaskPaneInstances.Values.Where(Function(i) i.WorkbookName = name).ToList()
            tpi.StopRangeValidityCheck()
            tpi.SourceWorkbookClosed()
        Next
    End Sub

#End Region

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        log4net.LogManager.Shutdown()
    End Sub

    Protected Overrides Function RequestComAddInAutomationService() As Object
        Return New SlideFabAPI
    End Function

End Class
