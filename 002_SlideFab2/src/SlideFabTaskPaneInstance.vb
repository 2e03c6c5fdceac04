' Creates and coordinates, for one PowerPoint presentation, four custom task panes that each host
' a WPF control inside a WinForms ElementHost, and ties them to an Excel source workbook. The
' constructor restores the Excel path and each pane's visibility from presentation tags, and the
' VisibleChanged handlers write that state back and keep the ribbon toggle buttons in step.
' Opening a pane can open the source workbook through OpenSourceWorkbookAutomatically, which finds
' or starts Excel in OpenSourceWorkbook. While Excel is being reached, a busy window runs on its
' own STA thread and is closed through the shared closeSignal flag. The WB getter drops the
' workbook once Excel is found unusable, and SourceWorkbookClosed resets the workbook state and
' the controls' PPT references.
Option Explicit On

Imports System.Windows.Forms.Integration
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools
Imports Microsoft.VisualBasic.ApplicationServices

Imports GarveVio
Imports GarveVio.ApplicationFunctions
Imports GarveVio.AltaVel
Imports GarveVio.MarshalHelper
Imports GarveVio.OfficeEnums
Imports GarveVio.PathFunctions
Imports GarveVio.PowerpointFunctions
Imports GarveVio.RangeFunctions
Imports GarveVio.WorkbookFunctions
Imports RenleDex
Imports RenleDex.ReferenceEdit

Imports SlideFabControls
Imports SlideFabLogic

Partial Public Class SlideFabTaskPaneInstance
    ''' <summary>
    ''' Records which branch of OpenSourceWorkbook supplied the Excel instance: a running Excel that
    ''' already had the file open gives Other, a running Excel from GetUsedXls gives
    ''' SlideFabInRunningXls, and a newly started Excel gives SlideFabInNewXls.
    ''' </summary>
    Public Enum WorkbookOpener
        NotSet
        SlideFabInRunningXls
        SlideFabInNewXls
        Other = 99
    End Enum
    ''' <summary>
    ''' The last state pushed to the ribbon's Excel select button by SetExcelRibbonState, kept so
    ''' that the ribbon is only called when the state changes.
    ''' </summary>
    Public Enum ExcelRibbonStates
        NotSet
        Ready
        Open
        Closed
    End Enum
    ''' <summary>
    ''' Assigned only inside OpenSourceWorkbook, on the branch that obtained the Excel application.
    ''' </summary>
    Public Property OpenedBy As WorkbookOpener
    ''' <summary>
    ''' Set True before each call to OpenSourceWorkbook from the constructor,
    ''' OpenSourceWorkbookAutomatically and OpenWorkbook, and reset to False in
    ''' SourceWorkbookClosed.
    ''' </summary>
    Dim sourceBookOpenedOnPurpose As Boolean = False

#Region "Properties"
    ''' <summary>
    ''' Assigned only in Workbook_AfterSave, from the saved workbook's Name.
    ''' </summary>
    Public Property WorkbookName As String
    Public Property PaneAutomation As CustomTaskPane
    Public Property PaneAdvanced As CustomTaskPane
    Public Property PaneSlidesShapes As CustomTaskPane
    Public Property PanePreflight As CustomTaskPane

    ''' <summary>
    ''' Each user control is handed to CustomTaskPanes.Add, and its Controls.Item(0) is the
    ''' ElementHost holding the WPF control; the focus handlers and RemakePanel both depend on that
    ''' host being the first child.
    ''' </summary>
    Public Property UCAutomation As New Windows.Forms.UserControl
    Public Property UCSlidesShapes As New Windows.Forms.UserControl
    Public Property UCAdvanced As New Windows.Forms.UserControl
    Public Property UCPreflight As New Windows.Forms.UserControl

    ''' <summary>
    ''' These WPF controls outlive their panes, because RemakePanel moves each one into a new
    ''' ElementHost instead of recreating it.
    ''' </summary>
    Public Property SS As SlideFabControls.SlidesShapes
    Public Property AM As SlideFabControls.Automation
    Public Property Advanced As SlideFabControls.Advanced
    Public Property Preflight As SlideFabControls.Preflight

    ''' <summary>
    ''' Both handlers start from the presentation's folder. The Excel one then takes its path from
    ''' the presentation tags, and the PowerPoint one is passed to the Advanced control.
    ''' </summary>
    Public Property ExcelSourcePathHandling As PathHandling
    Public Property PowerpointDestinationPathHandling As PathHandling

    ''' <summary>
    ''' Computed once in the constructor and passed on to GetNameOrElseAddressForRange when a
    ''' reference edit is filled.
    ''' </summary>
    Public Property IsAtLeastOffice365or2019 As Boolean

    ''' <summary>
    ''' SetExcelRibbonState reads this backing field directly, so the ribbon state is decided
    ''' without the Excel liveness check done by the getter.
    ''' </summary>
    Private _WB As Excel.Workbook

    ''' <summary>
    ''' Every read calls AssertXLSIsRunning. When it throws ExcelRestartRequiredException, the field
    ''' is cleared, so later reads return Nothing at once; any other exception passes to the caller.
    ''' </summary>
    Public Property WB As Excel.Workbook
        Get
            If Not IsNothing(_WB) Then
                Try
                    AssertXLSIsRunning(_WB)
                Catch ex As ExcelRestartRequiredException
                    _WB = Nothing
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If

            Return _WB
        End Get
        Set(value As Excel.Workbook)
            _WB = value
        End Set
    End Property

    ''' <summary>
    ''' Used as the store for all SLIDEFAB_ tags and for the window caption.
    ''' </summary>
    Public Property Pres As PowerPoint.Presentation
    Public Property WindowHWND As Integer
    ''' <summary>
    ''' Set by ReferenceEditGotFocus whenever a reference edit in the slides/shapes, automation or
    ''' advanced control gains focus.
    ''' </summary>
    Public Property LastFocussedReferenceEdit As RenleDex.ReferenceEdit
    Public ReadOnly Property Log As HSLogger
        Get
            Return _log
        End Get
    End Property

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Order matters here. The path handlers exist before the tags are read, and each pane's
    ''' visibility is restored before its VisibleChanged handler is attached, so the restore neither
    ''' rewrites the tag nor opens Excel. The single open attempt at the end then covers all
    ''' restored panes.
    ''' </summary>
    Public Sub New(locale As String, p As PowerPoint.Presentation, wnHwnd As Integer, ByRef licenseValidation As SlideFabLogic.LicenseValidation, ByRef log As HSLogger)
        Dim ThisAddIn = Globals.ThisAddIn
        m_locale = locale
        Pres = p
        WindowHWND = wnHwnd

        _log = log

        'PathHandlers
        'Powerpoint selected path is always the destination path
        PowerpointDestinationPathHandling = New PathHandling(p.Path)
        ' Starts from the presentation folder and is overwritten just below by the stored relative
        ' or absolute path.
        ExcelSourcePathHandling = New PathHandling(p.Path)

        IsAtLeastOffice365or2019 = IsAtLeastPowerPoint365or2019(Globals.ThisAddIn.Application)

        'Read last selection mode from PowerPoint
        If True.ToString() = PowerpointFunctions.ReadTag(Pres, "SLIDEFAB_EXCELFILEPATHSELECTMODERELATIVE") Then
            ExcelSourcePathHandling.Path = PowerpointFunctions.ReadTag(p, "SLIDEFAB_EXCELFILENAMERELATIVE")
        Else
            ExcelSourcePathHandling.Path = PowerpointFunctions.ReadTag(p, "SLIDEFAB_EXCELFILENAMEABSOLUTE")
        End If

        ' The pane is created around a still empty user control; the WPF control is hosted in it a
        ' few lines further on.
        PaneSlidesShapes = ThisAddIn.CustomTaskPanes.Add(UCSlidesShapes, My.Resources.PPTTaskPaneNameSlidesShapes)

        Dim slidesShapesControl = New SlideFabControls.SlidesShapes(locale, licenseValidation)
        ' Lets the control ask this instance to fill one of its reference edits from the current
        ' Excel selection.
        slidesShapesControl.ExcelSelectionInsert = AddressOf SetReferenceEditText
        Me.SS = slidesShapesControl
        Dim SSEH As New ElementHost With {.Child = Me.SS}
        UCSlidesShapes.Controls.Add(SSEH)
        SSEH.Dock = DockStyle.Fill

        PaneSlidesShapes.DockPosition = MsoCTPDockPosition.msoCTPDockPositionLeft
        ' Visibility is set here while no VisibleChanged handler is attached yet, so the ribbon
        ' button is checked by hand.
        If SlideFabControls.ProjectSettings.RestorePaneVisibility Then
            If True.ToString() = PowerpointFunctions.ReadTag(Pres, "SLIDEFAB_PANEOPENSTATEISLIDESSHAPES") Then
                Globals.Ribbons.SlideFabRibbon.TBSlidesShapes.Checked = True
                PaneSlidesShapes.Visible = True
            End If
        End If
        AddHandler PaneSlidesShapes.VisibleChanged, AddressOf PaneSlidesShapes_VisibleChanged
        AddHandler Me.SS.ReferenceEditGotFocus, AddressOf ReferenceEditGotFocus

        PaneAutomation = ThisAddIn.CustomTaskPanes.Add(UCAutomation, My.Resources.PPTTaskPaneNameAutomation)

        Dim Auto = New SlideFabControls.Automation(locale, licenseValidation)
        Auto.ExcelSelectionInsert = AddressOf SetReferenceEditText
        Me.AM = Auto
        Dim AMEH As New ElementHost With {.Child = Me.AM}
        UCAutomation.Controls.Add(AMEH)
        AMEH.Dock = DockStyle.Fill
        PaneAutomation.DockPosition = MsoCTPDockPosition.msoCTPDockPositionLeft
        If SlideFabControls.ProjectSettings.RestorePaneVisibility Then
            If True.ToString() = PowerpointFunctions.ReadTag(Pres, "SLIDEFAB_PANEOPENSTATEAUTOMATION") Then
                Globals.Ribbons.SlideFabRibbon.TBAutomation.Checked = True
                PaneAutomation.Visible = True
            End If
        End If
        AddHandler PaneAutomation.VisibleChanged, AddressOf PaneAutomation_VisibleChanged
        AddHandler Me.AM.ReferenceEditGotFocus, AddressOf ReferenceEditGotFocus

        PaneAdvanced = ThisAddIn.CustomTaskPanes.Add(UCAdvanced, My.Resources.PPTTaskPaneNameAdvanced)

        Dim ioc = New SlideFabControls.Advanced(locale, p, licenseValidation)
        ioc.ExcelSelectionInsert = AddressOf SetReferenceEditText
        Advanced = ioc
        Advanced.SetPathHandling(PowerpointDestinationPathHandling)
        Dim IOEH As New ElementHost With {.Child = Me.Advanced}
        UCAdvanced.Controls.Add(IOEH)
        IOEH.Dock = DockStyle.Fill
        PaneAdvanced.DockPosition = MsoCTPDockPosition.msoCTPDockPositionLeft
        If SlideFabControls.ProjectSettings.RestorePaneVisibility Then
            If True.ToString() = PowerpointFunctions.ReadTag(Pres, "SLIDEFAB_PANEOPENSTATEINPUTOUTPUT") Then
                Globals.Ribbons.SlideFabRibbon.TBAdvanced.Checked = True
                PaneAdvanced.Visible = True
            End If
        End If
        AddHandler PaneAdvanced.VisibleChanged, AddressOf PaneAdvanced_VisibleChanged
        AddHandler Advanced.ReferenceEditGotFocus, AddressOf ReferenceEditGotFocus

        ' The focus handlers hang on each pane's ElementHost. Preflight's host is wired separately
        ' further down, once its pane exists.
        AddHandler UCAdvanced.Controls.Item(0).GotFocus, AddressOf IOGotFocus
        AddHandler UCSlidesShapes.Controls.Item(0).GotFocus, AddressOf SSGotFocus
        AddHandler UCAutomation.Controls.Item(0).GotFocus, AddressOf AMGotFocus

        PanePreflight = ThisAddIn.CustomTaskPanes.Add(UCPreflight, My.Resources.PPTTaskPaneNamePreflight)
        Me.Preflight = New SlideFabControls.Preflight(locale, p, licenseValidation)
        Dim PFEH As New ElementHost With {.Child = Me.Preflight}
        UCPreflight.Controls.Add(PFEH)
        PFEH.Dock = DockStyle.Fill
        PanePreflight.DockPosition = MsoCTPDockPosition.msoCTPDockPositionLeft
        If SlideFabControls.ProjectSettings.RestorePaneVisibility Then
            If True.ToString() = PowerpointFunctions.ReadTag(Pres, "SLIDEFAB_PANEOPENSTATEPREFLIGHT") Then
                Globals.Ribbons.SlideFabRibbon.TBPreflight.Checked = True
                PanePreflight.Visible = True
            End If
        End If
        AddHandler PanePreflight.VisibleChanged, AddressOf PanePreflight_VisibleChanged
        AddHandler UCPreflight.Controls.Item(0).GotFocus, AddressOf PFGotFocus

        ' Preflight's visibility is not part of this check. Even when a pane is visible,
        ' OpenSourceWorkbookAutomatically still opens Excel only if the auto-open tag reads True
        ' and no workbook is held.
        If PaneAdvanced.Visible OrElse PaneAutomation.Visible OrElse PaneSlidesShapes.Visible Then
            sourceBookOpenedOnPurpose = True
            OpenSourceWorkbookAutomatically()
        End If

    End Sub
    ''' <summary>
    ''' Does nothing when no range validity check object exists.
    ''' </summary>
    Friend Sub StopRangeValidityCheck()
        If Not IsNothing(m_RangeValidityCheck) Then
            m_RangeValidityCheck.StopCheck()
        End If
    End Sub

#End Region

#Region "Private methods"
    ''' <summary>
    ''' The pane host that last received focus; it stops each focus handler from running its
    ''' sequence again for the same pane.
    ''' </summary>
    Private _lastFocussedUC As Windows.Forms.UserControl

    ''' <summary>
    ''' When no workbook is held, it first tries to adopt Excel's active workbook, which may show
    ''' message boxes. The text is then built from whatever WB returns, which can still be Nothing.
    ''' </summary>
    Private Sub SetReferenceEditText(re As RenleDex.ReferenceEdit)
        If IsNothing(WB) Then
            TryCaptureSourceWorkbook()
        End If
        re.Text = GetNameOrElseAddressForRange(WB, IsAtLeastOffice365or2019, re.MultiCellSelect)
    End Sub

    ''' <summary>
    ''' When the Advanced host gains focus and was not the last one, it calls Focus on the other
    ''' three WPF controls. Their hosts' GotFocus handlers are detached during those calls, so any
    ''' focus they raise cannot re-enter a handler and change _lastFocussedUC; the handlers are
    ''' attached again afterwards.
    ''' </summary>
    Private Sub IOGotFocus(sender As Object, e As EventArgs)
        If IsNothing(_lastFocussedUC) OrElse Not (_lastFocussedUC.Equals(UCAdvanced)) Then
            _lastFocussedUC = UCAdvanced
            RemoveHandler UCSlidesShapes.Controls.Item(0).GotFocus, AddressOf SSGotFocus
            RemoveHandler UCAutomation.Controls.Item(0).GotFocus, AddressOf AMGotFocus
            RemoveHandler UCPreflight.Controls.Item(0).GotFocus, AddressOf PFGotFocus
            SS.Focus()
            AM.Focus()
            Preflight.Focus()
            AddHandler UCSlidesShapes.Controls.Item(0).GotFocus, AddressOf SSGotFocus
            AddHandler UCAutomation.Controls.Item(0).GotFocus, AddressOf AMGotFocus
            AddHandler UCPreflight.Controls.Item(0).GotFocus, AddressOf PFGotFocus
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as IOGotFocus, for the slides/shapes host, calling Focus on the advanced,
    ''' automation and preflight controls.
    ''' </summary>
    Private Sub SSGotFocus(sender As Object, e As EventArgs)
        If IsNothing(_lastFocussedUC) OrElse Not (_lastFocussedUC.Equals(UCSlidesShapes)) Then
            _lastFocussedUC = UCSlidesShapes
            RemoveHandler UCAdvanced.Controls.Item(0).GotFocus, AddressOf IOGotFocus
            RemoveHandler UCAutomation.Controls.Item(0).GotFocus, AddressOf AMGotFocus
            RemoveHandler UCPreflight.Controls.Item(0).GotFocus, AddressOf PFGotFocus
            Advanced.Focus()
            AM.Focus()
            Preflight.Focus()
            AddHandler UCAdvanced.Controls.Item(0).GotFocus, AddressOf IOGotFocus
            AddHandler UCAutomation.Controls.Item(0).GotFocus, AddressOf AMGotFocus
            AddHandler UCPreflight.Controls.Item(0).GotFocus, AddressOf PFGotFocus
        End If
    End Sub

    ''' <summary>
    ''' Same sequence for the automation host, calling Focus on the advanced, slides/shapes and
    ''' preflight controls.
    ''' </summary>
    Private Sub AMGotFocus(sender As Object, e As EventArgs)
        If IsNothing(_lastFocussedUC) OrElse Not (_lastFocussedUC.Equals(UCAutomation)) Then
            _lastFocussedUC = UCAutomation
            RemoveHandler UCAdvanced.Controls.Item(0).GotFocus, AddressOf IOGotFocus
            RemoveHandler UCSlidesShapes.Controls.Item(0).GotFocus, AddressOf SSGotFocus
            RemoveHandler UCPreflight.Controls.Item(0).GotFocus, AddressOf PFGotFocus
            Advanced.Focus()
            SS.Focus()
            Preflight.Focus()
            AddHandler UCAdvanced.Controls.Item(0).GotFocus, AddressOf IOGotFocus
            AddHandler UCSlidesShapes.Controls.Item(0).GotFocus, AddressOf SSGotFocus
            AddHandler UCPreflight.Controls.Item(0).GotFocus, AddressOf PFGotFocus
        End If
    End Sub

    ''' <summary>
    ''' Same sequence for the preflight host, calling Focus on the slides/shapes, automation and
    ''' advanced controls.
    ''' </summary>
    Private Sub PFGotFocus(sender As Object, e As EventArgs)
        If IsNothing(_lastFocussedUC) OrElse Not (_lastFocussedUC.Equals(UCPreflight)) Then
            _lastFocussedUC = UCPreflight
            RemoveHandler UCSlidesShapes.Controls.Item(0).GotFocus, AddressOf SSGotFocus
            RemoveHandler UCAutomation.Controls.Item(0).GotFocus, AddressOf AMGotFocus
            RemoveHandler UCAdvanced.Controls.Item(0).GotFocus, AddressOf IOGotFocus
            SS.Focus()
            AM.Focus()
            Advanced.Focus()
            AddHandler UCSlidesShapes.Controls.Item(0).GotFocus, AddressOf SSGotFocus
            AddHandler UCAutomation.Controls.Item(0).GotFocus, AddressOf AMGotFocus
            AddHandler UCAdvanced.Controls.Item(0).GotFocus, AddressOf IOGotFocus
        End If
    End Sub

    ''' <summary>
    ''' For each control that exists, the pane is rebuilt first so it gets the title read from
    ''' resources at this point, and then the control's locale is set and its texts reloaded.
    ''' </summary>
    Public Sub SetLocale(locale As String)
        If Not IsNothing(AM) Then
            PaneAutomation = RemakePanel(PaneAutomation, My.Resources.PPTTaskPaneNameAutomation, AddressOf PaneAutomation_VisibleChanged)
            AM.Locale = locale
            AM.ReloadLocalization()
        End If
        If Not IsNothing(Advanced) Then
            PaneAdvanced = RemakePanel(PaneAdvanced, My.Resources.PPTTaskPaneNameAdvanced, AddressOf PaneAdvanced_VisibleChanged)
            Advanced.Locale = locale
            Advanced.ReloadLocalization()
        End If
        If Not IsNothing(SS) Then
            PaneSlidesShapes = RemakePanel(PaneSlidesShapes, My.Resources.PPTTaskPaneNameSlidesShapes, AddressOf PaneSlidesShapes_VisibleChanged)
            SS.Locale = locale
            SS.ReloadLocalization()
        End If
        If Not IsNothing(Preflight) Then
            PanePreflight = RemakePanel(PanePreflight, My.Resources.PPTTaskPaneNamePreflight, AddressOf PanePreflight_VisibleChanged)
            Preflight.Locale = locale
            Preflight.ReloadLocalization()
        End If
    End Sub

    ''' <summary>
    ''' Replaces a task pane with a new one carrying a new title while keeping the same WPF control,
    ''' dock position and visibility. If reading the old pane's state throws, it is treated as
    ''' disposed: the new pane is hidden and docked left, and the old pane is not removed from the
    ''' collection.
    ''' </summary>
    Private Function RemakePanel(oldTaskPane As CustomTaskPane, title As String, visibilityChangedHandler As EventHandler) As CustomTaskPane
        Dim panelToReplace As CustomTaskPane
        panelToReplace = oldTaskPane
        Dim visible As Boolean = False
        Dim dock As MsoCTPDockPosition = MsoCTPDockPosition.msoCTPDockPositionLeft
        Dim disposed As Boolean = False
        Try
            visible = panelToReplace.Visible
            dock = panelToReplace.DockPosition
        Catch ex As Exception
            disposed = True
        End Try
        ' The handler is detached before hiding, so hiding the old pane neither unchecks the
        ' ribbon button nor writes a False visibility tag.
        RemoveHandler oldTaskPane.VisibleChanged, visibilityChangedHandler
        oldTaskPane.Visible = False

        Dim uc As New Windows.Forms.UserControl
        Dim ue As System.Windows.UIElement = DirectCast(oldTaskPane.Control.Controls.Item(0), ElementHost).Child
        ' The WPF element is cleared from its old host before it is placed in the new one, because
        ' a WPF element can have only one logical parent.
        DirectCast(oldTaskPane.Control.Controls.Item(0), ElementHost).Child = Nothing
        Dim eh As New ElementHost With {.Child = ue}
        uc.Controls.Add(eh)
        eh.Dock = System.Windows.Forms.DockStyle.Fill
        oldTaskPane = Globals.ThisAddIn.CustomTaskPanes.Add(uc, title)
        ' The new pane stays hidden while its dock position is set, and then takes on the old
        ' pane's visibility. Its handler is attached only afterwards, so this restore does not
        ' fire it.
        oldTaskPane.Visible = False
        oldTaskPane.DockPosition = dock
        oldTaskPane.Visible = visible
        AddHandler oldTaskPane.VisibleChanged, visibilityChangedHandler
        ' The old pane is removed last, after its content has moved and the new pane is in place.
        If Not disposed Then
            Globals.ThisAddIn.CustomTaskPanes.Remove(panelToReplace)
        End If
        Return oldTaskPane
    End Function

    ''' <summary>
    ''' Writes the given string into the reference edit that last had focus, and does nothing while
    ''' none has had focus.
    ''' </summary>
    Private Sub ReferenceEditInsertCalled(Sender As Object, e As StringEventArgs)
        If (Not IsNothing(LastFocussedReferenceEdit)) Then
            LastFocussedReferenceEdit.Text = e.StringProperty
        End If
    End Sub

    ''' <summary>
    ''' On every change, the ribbon toggle and the presentation tag follow the pane's visibility,
    ''' which the constructor reads again next time. Showing the pane tries an automatic open, which
    ''' does nothing if a workbook is held or the auto-open tag is not True.
    ''' </summary>
    Private Sub PaneSlidesShapes_VisibleChanged(sender As Object, e As EventArgs)
        Globals.Ribbons.SlideFabRibbon.TBSlidesShapes.Checked = PaneSlidesShapes.Visible
        If Pres IsNot Nothing Then
            PowerpointFunctions.WriteTag(Pres, "SLIDEFAB_PANEOPENSTATEISLIDESSHAPES", PaneSlidesShapes.Visible)
        End If

        If PaneSlidesShapes.Visible Then
            OpenSourceWorkbookAutomatically()
        End If
    End Sub
    ''' <summary>
    ''' Same pattern as the slides/shapes handler, using the automation toggle and tag.
    ''' </summary>
    Private Sub PaneAutomation_VisibleChanged(sender As Object, e As EventArgs)
        Globals.Ribbons.SlideFabRibbon.TBAutomation.Checked = PaneAutomation.Visible
        If Pres IsNot Nothing Then
            PowerpointFunctions.WriteTag(Pres, "SLIDEFAB_PANEOPENSTATEAUTOMATION", PaneAutomation.Visible)
        End If

        If PaneAutomation.Visible Then
            OpenSourceWorkbookAutomatically()
        End If
    End Sub
    ''' <summary>
    ''' Same pattern for the advanced pane. Its tag name ends in INPUTOUTPUT, and the constructor
    ''' reads the same name, so the two must be kept matching.
    ''' </summary>
    Private Sub PaneAdvanced_VisibleChanged(sender As Object, e As EventArgs)
        Globals.Ribbons.SlideFabRibbon.TBAdvanced.Checked = PaneAdvanced.Visible
        If Pres IsNot Nothing Then
            PowerpointFunctions.WriteTag(Pres, "SLIDEFAB_PANEOPENSTATEINPUTOUTPUT", PaneAdvanced.Visible)
        End If

        If PaneAdvanced.Visible Then
            OpenSourceWorkbookAutomatically()
        End If
    End Sub


    ''' <summary>
    ''' Same pattern for the preflight pane. Showing it also tries an automatic open, although the
    ''' constructor's initial check leaves Preflight out.
    ''' </summary>
    Private Sub PanePreflight_VisibleChanged(sender As Object, e As EventArgs)
        Globals.Ribbons.SlideFabRibbon.TBPreflight.Checked = PanePreflight.Visible
        If Pres IsNot Nothing Then
            PowerpointFunctions.WriteTag(Pres, "SLIDEFAB_PANEOPENSTATEPREFLIGHT", PanePreflight.Visible)
        End If

        If PanePreflight.Visible Then
            OpenSourceWorkbookAutomatically()
        End If
    End Sub
#End Region

#Region "Excel"

    ''' <summary>
    ''' Assigned only in the constructor and exposed through the read-only Log property.
    ''' </summary>
    Private ReadOnly _log As HSLogger

    ''' <summary>
    ''' Culture name used for the control texts and for the UI culture of the busy window thread.
    ''' </summary>
    Private ReadOnly m_locale As String
    ''' <summary>
    ''' Created on the busy window thread and set back to Nothing once its ShowDialog returns.
    ''' OpenSourceWorkbook checks it to see whether a busy window is still up.
    ''' </summary>
    Dim m_busyWindow As BusyWindow
    ''' <summary>
    ''' Shared between the UI thread and the busy window thread. OpenSourceWorkbook sets it False
    ''' before starting the thread and True when it finishes or gives up, and the window is handed a
    ''' function that reads it.
    ''' </summary>
    Dim closeSignal As Boolean
    Dim newWindowThread As Threading.Thread

    ''' <summary>
    ''' Runs on the separate STA thread. ShowDialog blocks this thread until the busy window closes,
    ''' after which the field is cleared so a later call no longer sees a window up.
    ''' </summary>
    Private Sub ThreadStartingpoint()
        'Sets localization for this thread
        Threading.Thread.CurrentThread.CurrentUICulture = Globalization.CultureInfo.GetCultureInfo(m_locale)
        m_busyWindow = New BusyWindow(m_locale, Function() closeSignal) With {.Text = My.Resources.OpeningExcel}
        m_busyWindow.ShowDialog()
        m_busyWindow = Nothing
    End Sub

    ''' <summary>
    ''' Opens the excel workbook with the path and name given in the source path handling.
    ''' If a busy window is still up from an earlier call, its thread is aborted. A new busy window is opened in a separate thread
    ''' and closed via the shared close signal once the workbook has been opened.
    ''' </summary>
    Public Sub OpenSourceWorkbook(Optional offerFileSelectionIfFileNotFound As Boolean = True)
        If ExcelSourcePathHandling.AbsolutePath <> Nothing Then
            'busy indicator 
            closeSignal = False
            'set to true in the end, this ends the close-thread
            If Not IsNothing(m_busyWindow) Then
                Try
                    'further steps break the thread as resources are being used by multiple instances.
                    newWindowThread.Abort()
                Catch ex As Exception
                End Try
            End If

            ' A new thread for each open. The STA apartment is needed to show a window, and
            ' IsBackground keeps this thread from holding the process open.
            newWindowThread = New Threading.Thread(AddressOf ThreadStartingpoint)
            newWindowThread.SetApartmentState(Threading.ApartmentState.STA)
            newWindowThread.IsBackground = True
            newWindowThread.Start()


            ' Stays Nothing when no Excel is running, and that later leads to a new Excel being
            ' started.
            Dim xls As Excel.Application = Nothing

            'check if the workbook is already open (if user manually opened it) or open a new Excel and open the file.
            Dim repeatCheckCycle = True
            'True indicates a corrupt excel or a killed process that was not removed properly. In most cases it is repaired by itself while looping and waiting under normal circumstances. 
            Do
                ' Reset on every pass. It is only set True when killing an unusable Excel still
                ' leaves an Excel running, so the lookup repeats against the remaining instance.
                repeatCheckCycle = False
                If Globals.ThisAddIn.IsXlsRunning() Then
                    If Globals.ThisAddIn.WorkbookIsOpen(ExcelSourcePathHandling.Filename) Then
                        'The user must have manually opened it earlier. In this case, we take this xls-application here
                        xls = Globals.ThisAddIn.GetActiveXls(ExcelSourcePathHandling.Filename)
                        OpenedBy = WorkbookOpener.Other
                    Else
                        'SlideFab must have opened the workbook before and the user closed it. In this case, we open it again in a running instance
                        xls = Globals.ThisAddIn.GetUsedXls()
                        OpenedBy = WorkbookOpener.SlideFabInRunningXls
                    End If
                End If

                If Not IsNothing(xls) Then
                    Try
                        ' An Excel that fails this check is killed by its window handle. If that
                        ' throws, KillExcel is called with -1 instead.
                        AssertXLSIsRunning(xls)
                    Catch ex As Exception
                        'We must try to kill the corrupt xls.
                        Try
                            KillExcel(xls.Hwnd)
                            If Globals.ThisAddIn.IsXlsRunning() Then
                                repeatCheckCycle = True
                            End If
                        Catch exc As Exception
                            KillExcel(-1)
                        End Try
                        ' The killed Excel is not used again; a running one is looked up anew,
                        ' else a new one is started below.
                        xls = Nothing
                    End Try
                End If
            Loop While repeatCheckCycle
            Dim workbook As Excel.Workbook = Nothing

            If Not IsNothing(xls) Then
                ' While Excel is in edit mode the open is abandoned with a warning, and
                ' Interactive is left untouched. The busy window is only signalled if it has
                ' already appeared.
                If IsEditing(xls) Then
                    If Not IsNothing(m_busyWindow) Then
                        Try
                            closeSignal = True
                        Catch ex As Exception
                            'busyWindow.Close() throws unhandled exception (figures GUI thread not joining other process) if it couldn't be closed yet
                        End Try
                    End If
                    MsgBox(My.Resources.ExcelFormulaBarWarning)
                    Exit Sub
                Else
                    ' Interactive stays False while the workbook is located and opened, and is
                    ' switched back to True near the end of this method.
                    xls.Interactive = False
                    xls.Visible = True
                    Try
                        ' If the workbook cannot be taken from the running Excel, the busy window
                        ' is signalled, the user is told, and the method returns.
                        workbook = GetWorkbookFromRunningXls(xls, ExcelSourcePathHandling.Filename)
                    Catch ex As ExcelRestartRequiredException
                        closeSignal = True
                        MsgBox(My.Resources.CouldNotFindOpenWorkbook)
                        Exit Sub
                    End Try
                End If

            End If

            If IsNothing(workbook) Then
                ' Reached when no running Excel supplied the workbook. The file is opened from the
                ' absolute path, or from the fallback path when there is none.
                Dim absolutePath = ExcelSourcePathHandling.GetAbsolutePathOrElseFallbackPath
                If absolutePath <> Nothing Then
                    ' A new Excel is started only when no running one was found, and it is marked
                    ' as started by SlideFab.
                    If IsNothing(xls) Then
                        xls = Globals.ThisAddIn.GetNewXLs()
                        OpenedBy = WorkbookOpener.SlideFabInNewXls
                        Globals.ThisAddIn.MarkXlsAsStartedBySlideFab(xls)
                        xls.Interactive = False
                        xls.Visible = True
                    End If
                    workbook = GetWorkbookFromFile(xls, absolutePath)
                End If
            End If
            If Not IsNothing(workbook) Then
                'success. update excel ribbon buttons
                InitSlideFabTPI(workbook)
                If Not workbook.Application.Visible Then
                    workbook.Application.Visible = True
                End If
                ' If Excel cannot be brought forward, Excel is killed and the whole open is
                ' started again by a recursive call, which finishes the work.
                If Not AppActivateWrapper(workbook) Then
                    'Excel shut itself down, probably because of a corrupt workbook
                    KillExcel(-1)
                    closeSignal = True
                    OpenSourceWorkbook()
                    Exit Sub
                End If

                ' Brings PowerPoint back to the front after Excel has been activated.
                Globals.ThisAddIn.Application.Activate()
            End If

            ' Signals the busy window on every path that reaches this point, whether or not a
            ' workbook was opened.
            closeSignal = True

            If Not IsNothing(xls) Then
                xls.Interactive = True
                xls.ScreenUpdating = False
                xls.ScreenUpdating = True
                ' Only the local Excel application reference is released here; the workbook
                ' variable is not released in this method.
                Release(xls)
            End If

            ' The caption is refreshed whether or not a workbook was opened.
            SetCaption()

            ' If nothing was opened, the user may pick a file, and SelectAndOpenWorkbook runs
            ' OpenSourceWorkbook again with that path.
            If IsNothing(workbook) Then
                If MsgBox(My.Resources.OpenExcelSourceNotFoundMessage, vbYesNo) = vbYes Then
                    SelectAndOpenWorkbook()
                End If
            End If
        End If
    End Sub

    Private m_Last_State As ExcelRibbonStates = ExcelRibbonStates.NotSet
    ''' <summary>
    ''' Maps the state to three ribbon looks: a held workbook gives Open, no absolute path gives
    ''' Ready, and a path without a workbook gives Closed. For example, two calls in a row with a
    ''' workbook held call SBExcelSelect_SetOpen once; the second call changes nothing.
    ''' </summary>
    Friend Sub SetExcelRibbonState()
        If Not IsNothing(_WB) Then
            If m_Last_State <> ExcelRibbonStates.Open Then
                Globals.Ribbons.SlideFabRibbon.SBExcelSelect_SetOpen()
                m_Last_State = ExcelRibbonStates.Open
            End If
        ElseIf ExcelSourcePathHandling.AbsolutePath = Nothing Then
            If m_Last_State <> ExcelRibbonStates.Ready Then
                Globals.Ribbons.SlideFabRibbon.SBExcelSelect_SetReady()
                m_Last_State = ExcelRibbonStates.Ready
            End If
        Else
            If m_Last_State <> ExcelRibbonStates.Closed Then
                Globals.Ribbons.SlideFabRibbon.SBExcelSelect_SetClosed()
                m_Last_State = ExcelRibbonStates.Closed
            End If
        End If
    End Sub


    ''' <summary>
    ''' This function tries to get the active xls workbook from the multiple running instances of excel. This workbook Is considered To be the source workbook
    ''' </summary>
    ''' <returns>True If the active workbook was found And the source workbook was opened.</returns>
    Public Function TryCaptureSourceWorkbook() As Boolean
        ' Treats the active workbook of the Excel returned by GetUsedXls as the new source and
        ' overwrites the stored path with its full name. Each failure case shows a message box,
        ' and the result is read through the WB getter after InitSlideFabTPI.
        Dim xls As Excel.Application = Nothing
        If Globals.ThisAddIn.IsXlsRunning() Then
            xls = Globals.ThisAddIn.GetUsedXls()
            If Not IsNothing(xls) Then
                Dim workbook = xls.ActiveWorkbook
                If Not IsNothing(workbook) Then
                    ExcelSourcePathHandling.Path = workbook.FullName
                    'If it adresses a temp file or a folder without a path seperator in the name, it is safe to assume it isn't save
                    If workbook.FullName.StartsWith(IO.Path.GetTempPath()) OrElse Not workbook.FullName.Contains(IO.Path.DirectorySeparatorChar) Then
                        MsgBox(My.Resources.SaveExcelReminder)
                    End If
                    InitSlideFabTPI(workbook)
                Else
                    MsgBox(My.Resources.CouldNotFindOpenWorkbook)
                End If
            End If
        Else
            MsgBox(My.Resources.StartExcelRequired)
        End If
        Release(xls)

        SetCaption()

        ' Read through the getter, so an Excel found unusable makes the result False.
        Return Not IsNothing(WB)

    End Function

    Private m_RangeValidityCheck As RangeValidityCheck

    ''' <summary>
    ''' Stops the check and updates the ribbon from _WB, which this method does not clear, and then
    ''' returns focus to PowerPoint.
    ''' </summary>
    Private Sub RangeValidityCheckReportedWorkbookClose()
        If Not IsNothing(m_RangeValidityCheck) Then
            m_RangeValidityCheck.StopCheck()
        End If
        SetExcelRibbonState()
        Globals.ThisAddIn.Application.Activate()
    End Sub


    ''' <summary>
    ''' Window handle used by Workbook_AfterSave to find Excel again when WB is Nothing.
    ''' </summary>
    Private m_xls_hwnd As Integer


    ''' <summary>
    ''' If the workbook reference was lost, it is taken again from the Excel found by the stored
    ''' window handle. After a successful save, the new name and path are stored in the three path
    ''' tags that the constructor reads, and the caption is refreshed.
    ''' </summary>
    Private Sub Workbook_AfterSave(Success As Boolean)
        If IsNothing(WB) Then
            Dim xls As Excel.Application = Globals.ThisAddIn.GetXLSForHwnd(m_xls_hwnd)
            WB = xls.ActiveWorkbook
            Release(xls)
        End If
        If Success Then
            ' A path chosen relative stays relative under the workbook's new name.
            Dim relative As Boolean = FileFunctions.IsPathRelative(ExcelSourcePathHandling.Path)
            ' Path becomes absolute here, which is why its relativeness is read on the line above
            ' first.
            ExcelSourcePathHandling.Path = WB.FullName
            If relative Then ExcelSourcePathHandling.MakePathRelative()
            WorkbookName = WB.Name
            PowerpointFunctions.WriteTag(Pres, "SLIDEFAB_EXCELFILENAMEABSOLUTE", ExcelSourcePathHandling.AbsolutePath)
            PowerpointFunctions.WriteTag(Pres, "SLIDEFAB_EXCELFILENAMERELATIVE", ExcelSourcePathHandling.RelativePath)
            ' The mode tag is computed from the final Path, so on the next load the constructor
            ' picks the matching relative or absolute tag.
            PowerpointFunctions.WriteTag(Pres, "SLIDEFAB_EXCELFILEPATHSELECTMODERELATIVE", FileFunctions.IsPathRelative(ExcelSourcePathHandling.Path).ToString())
            SetCaption()
        End If
    End Sub

    '''<summary>Sets the window title to name of presentation | name of workbook</summary>
    Public Sub SetCaption()
        ' Read once into a local, so the getter's Excel check runs a single time and both branches
        ' see the same value.
        Dim workbook As Excel.Workbook = WB
        If Not IsNothing(workbook) Then
            Globals.ThisAddIn.Application.Caption = String.Concat(Pres.Name, " | ", workbook.Name)
        Else
            Globals.ThisAddIn.Application.Caption = Pres.Name
        End If
    End Sub

    ''' <summary>
    ''' Releases the workbook read through the getter, clears the range check, and clears PPT on the
    ''' slides/shapes, automation and advanced controls. The ribbon then shows Ready or Closed,
    ''' depending on whether a path is still stored.
    ''' </summary>
    Public Sub SourceWorkbookClosed()
        sourceBookOpenedOnPurpose = False
        Release(WB)
        WB = Nothing

        Release(m_RangeValidityCheck)
        m_RangeValidityCheck = Nothing
        SS.PPT = Nothing
        AM.PPT = Nothing
        Advanced.PPT = Nothing
        SetExcelRibbonState()
        SetCaption()
    End Sub

    Public Sub OpenSourceWorkbookAutomatically()

        'Redundant with OpenSourceWorkbook but it makes sure it doesn't open twice. Resetting the interactive property in Excel messes up the MultiCellSelection in the R1C1 system.
        If IsNothing(WB) Then
            ' Auto-open happens only when the SLIDEFAB_OPENEXCELSOURCEAUTOMATICALLY tag reads
            ' exactly as True.ToString().
            Dim trueString As String = True.ToString
            If trueString = ReadTag(Pres, "SLIDEFAB_OPENEXCELSOURCEAUTOMATICALLY") Then
                sourceBookOpenedOnPurpose = True
                OpenSourceWorkbook()
            End If
        End If
    End Sub
#End Region

#Region "ReferenceEdit"

    ''' <summary>
    ''' Raised by the slides/shapes, automation and advanced controls. DirectCast throws if the
    ''' sender is not a ReferenceEdit.
    ''' </summary>
    Private Sub ReferenceEditGotFocus(sender As Object, e As EventArgs)
        LastFocussedReferenceEdit = DirectCast(sender, RenleDex.ReferenceEdit)
    End Sub

#End Region

    Public ReadOnly Property WorkbookIsOpen As Boolean
        Get
            ' Compared by file name only, because GetFileName drops the folder part of the stored
            ' absolute path.
            Return Globals.ThisAddIn.WorkbookIsOpen(IO.Path.GetFileName(ExcelSourcePathHandling.AbsolutePath))
        End Get
    End Property

    ''' <summary>
    ''' Returns False when the file selection window does not confirm a choice; otherwise it returns
    ''' the result of OpenWorkbook.
    ''' </summary>
    Public Function SelectAndOpenWorkbook() As Boolean
        If ExcelSourcePathHandling.OpenFileSelectionWindow(PathHandling.PurposeItem.OpenExcel, My.Resources.SlideFabRibbonButtonOpenExcel, "Excel|*.xls?") Then
            Return OpenWorkbook()
        End If

        Return False
    End Function

    ''' <summary>
    ''' A file name that is already open in Excel is added to WorkbooksAlreadyOpened before opening.
    ''' The result is True whenever a path is stored, even if OpenSourceWorkbook then finds no
    ''' workbook.
    ''' </summary>
    Public Function OpenWorkbook() As Boolean
        If ExcelSourcePathHandling.Path <> Nothing Then
            Dim fn As String = IO.Path.GetFileName(ExcelSourcePathHandling.AbsolutePath)
            If Globals.ThisAddIn.WorkbookIsOpen(fn) Then
                Globals.ThisAddIn.WorkbooksAlreadyOpened.Add(fn)
            End If
            sourceBookOpenedOnPurpose = True
            OpenSourceWorkbook()

            Return True
        End If

        Return False
    End Function

#Region "Autocomplete"
    ''' <summary>
    ''' Starts as an empty set; being a HashSet, it keeps each equal suggestion only once.
    ''' </summary>
    Property AutoCompleteSuggestionSet As New HashSet(Of ReferenceEdit.AutoCompleteSuggestion)

#End Region
End Class
