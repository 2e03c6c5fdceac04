' The ribbon's handlers act on the task pane instance that
' Globals.ThisAddIn.SlideFabTaskPaneInstances holds for the active window's handle, so each button
' works on the presentation in the focused window. Labels come from resources through SetLanguage,
' which runs on load and after every language change. The Excel split button keeps its state only
' in its label text. The three SBExcelSelect_Set methods write that label, and the click handler
' picks its action by comparing the label with the same resource strings. A successful open,
' select or capture tiles Excel and PowerPoint side by side, and the Make dialog is wrapped so
' that any exception shuts both applications down.
Option Explicit On
Option Infer On
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Office.Interop
Imports GarveVio
Imports GarveVio.ApplicationFunctions
Imports GarveVio.MarshalHelper
Imports GarveVio.MiscFunctions
Imports GarveVio.WindowCalls
Imports GarveVio.PowerpointFunctions
Imports GarveVio.ImageFunctionality
Imports SlideFabControls
Imports SlideFabLogic

Public Class SlideFabRibbon

#Region "Collaboration and Utility Functions"

    ''' <summary>
    ''' Resolves the presentation through the task pane instance keyed by the active window's HWND,
    ''' so it needs an instance registered for that window.
    ''' </summary>
    Public ReadOnly Property ActivePresentation As PowerPoint.Presentation
        Get
            Return Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND).Pres
        End Get
    End Property

    ''' <summary>
    ''' Resource lookups follow the current thread's UI culture, so this must run after that culture
    ''' is changed to show the new language.
    ''' </summary>
    Private Sub SetLanguage()
        GWelcome.Label = My.Resources.SlideFabRibbonGroupWelcome

        BStartHere.Label = My.Resources.SlideFabRibbonButtenStartHere

        ' This overwrites any state label that SBExcelSelect carried, so a click on SBExcelSelect
        ' matches no Case below until one of the SBExcelSelect_Set methods runs again.
        SBExcelSelect.Label = My.Resources.SlideFabRibbonButtonOpenExcel
        BExcelOpen.Label = My.Resources.SlideFabRibbonButtonExcelOpen
        BExcelSelect.Label = My.Resources.SlideFabRibbonButtonExcelSelect
        BExcelCapture.Label = My.Resources.SlideFabRibbonButtonExcelCapture
        CBOpenExcelFileAutomatically.Label = My.Resources.SlideFabRibbonCheckBoxOpenExcelAutomaticallyLabel

        GControl.Label = My.Resources.SlideFabRibbonGroupControlLabel

        TBAutomation.Label = My.Resources.SlideFabRibbonButtonAutomationLabel
        TBSlidesShapes.Label = My.Resources.SlideFabRibbonButtonSlidesShapesLabel
        TBAdvanced.Label = My.Resources.SlideFabRibbonButtonAdvancedLabel
        TBPreflight.Label = My.Resources.SlideFabRibbonButtonPreflightLabel

        BMake.Label = My.Resources.SlideFabRibbonButtonMakeLabel

        GTile.Label = My.Resources.SlideFabRibbonGroupTileWindows

        BImportSettings.Label = My.Resources.SlideFabRibbonButtonImportSettingsLabel
        BExportSettings.Label = My.Resources.SlideFabRibbonButtonExportSettingsLabel
        BPurge.Label = My.Resources.SlideFabRibbonButtonPurgeLabel

        GGeneral.Label = My.Resources.SlideFabRibbonGroupGeneralLabel
        BPreferences.Label = My.Resources.SlideFabRibbonButtonPreferencesLabel
        BHelp.Label = My.Resources.SlideFabRibbonButtonHelpLabel
        BAbout.Label = My.Resources.SlideFabRibbonButtonAboutLabel
        BKey.Label = My.Resources.SlideFabRibbonButtonKeyLabel
        BVideos.Label = My.Resources.SlideFabRibbonButtonVideosLabel
        GLanguage.Label = My.Resources.SlideFabRibbonButtonLanguage

        GTools.Label = My.Resources.SlideFabRibbonGroupToolsLabel
        BReadFiles.Label = My.Resources.SlideFabReadFilesButtonLabel
        BLinkList.Label = My.Resources.SlideFabRibbonButtonLinkListLabel
        BKillExcel.Label = My.Resources.SlideFabRibbonButtonKillExcel
    End Sub
#End Region

#Region "Ribbon Events and Code"
    Private Sub BStartHere_Click(sender As Object, e As RibbonControlEventArgs) Handles BStartHere.Click
        Various.ShowSplashScreen(Globals.ThisAddIn.Version())
    End Sub

    Private Sub SBExcelSelect_Click(sender As Object, e As RibbonControlEventArgs) Handles SBExcelSelect.Click
        ' The label is the only record of the button's state; for example, when it reads the Ready
        ' resource text, a click behaves exactly like BExcelSelect.
        Select Case SBExcelSelect.Label
            Case My.Resources.SlideFabRibbonButtonOpenExcel_Ready
                BExcelSelect_Click(sender, e)
            Case My.Resources.SlideFabRibbonButtonOpenExcel_Closed
                BExcelOpen_Click(sender, e)
            Case My.Resources.SlideFabRibbonButtonOpenExcel_Open
                ' In the Open state the Excel application holding this instance's workbook is
                ' brought to the front, and the COM reference is released afterwards.
                Dim SlideFabInstance As SlideFabTaskPaneInstance = Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND)
                Dim TmpXlsApp As Excel.Application = Globals.ThisAddIn.GetActiveXls(SlideFabInstance.WorkbookName)
                If Not IsNothing(TmpXlsApp) Then AppActivateWrapper(TmpXlsApp)
                Release(TmpXlsApp)
        End Select
    End Sub

    Private Sub BExcelSelect_Click(sender As Object, e As RibbonControlEventArgs) Handles BExcelSelect.Click
        ' Tiling happens only when the selection reports success; passing BTileWindowsHorizontalXP
        ' as sender makes the tiler swap handles, which puts Excel on the left half.
        If Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND).SelectAndOpenWorkbook() Then
            BTileWindowsHorizontalPX_Click(BTileWindowsHorizontalXP, Nothing)
        End If
    End Sub

    Private Sub BExcelOpen_Click(sender As Object, e As RibbonControlEventArgs) Handles BExcelOpen.Click
        If Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND).OpenWorkbook() Then
            BTileWindowsHorizontalPX_Click(BTileWindowsHorizontalXP, Nothing)
        End If
    End Sub

    Private Sub BExcelCapture_Click(sender As Object, e As RibbonControlEventArgs) Handles BExcelCapture.Click
        If Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND).TryCaptureSourceWorkbook() Then
            BTileWindowsHorizontalPX_Click(BTileWindowsHorizontalXP, Nothing)
        End If
    End Sub

    Private Sub TBInputOutput_Click(sender As Object, e As RibbonControlEventArgs) Handles TBAdvanced.Click
        ' Without Multipane, checking this toggle hides the other panes it lists before its own
        ' pane is shown; unchecking only hides its own pane.
        If Not SlideFabControls.ProjectSettings.Multipane AndAlso TBAdvanced.Checked Then
            With Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND)
                If .PaneAutomation.Visible Then .PaneAutomation.Visible = False
                If .PaneSlidesShapes.Visible Then .PaneSlidesShapes.Visible = False
            End With
        End If
        Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND).PaneAdvanced.Visible = TBAdvanced.Checked
    End Sub

    Private Sub TBAutomation_Click(sender As Object, e As RibbonControlEventArgs) Handles TBAutomation.Click
        ' Same single-pane rule as the Advanced toggle, here hiding Slides/Shapes and Advanced.
        If Not SlideFabControls.ProjectSettings.Multipane AndAlso TBAutomation.Checked Then
            With Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND)
                If .PaneSlidesShapes.Visible Then .PaneSlidesShapes.Visible = False
                If .PaneAdvanced.Visible Then .PaneAdvanced.Visible = False
            End With
        End If
        Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND).PaneAutomation.Visible = TBAutomation.Checked
    End Sub

    Private Sub TBSlidesShapes_Click(sender As Object, e As RibbonControlEventArgs) Handles TBSlidesShapes.Click
        ' Same single-pane rule, here hiding Automation and Advanced.
        If Not SlideFabControls.ProjectSettings.Multipane AndAlso TBSlidesShapes.Checked Then
            With Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND)
                If .PaneAutomation.Visible Then .PaneAutomation.Visible = False
                If .PaneAdvanced.Visible Then .PaneAdvanced.Visible = False
            End With
        End If
        Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND).PaneSlidesShapes.Visible = TBSlidesShapes.Checked
    End Sub

    ''' <summary>
    ''' The attribute lets the Catch below also receive corrupted-state exceptions such as access
    ''' violations, which the runtime otherwise does not hand to managed catch blocks.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Private Sub BMake_Click(sender As Object, e As RibbonControlEventArgs) Handles BMake.Click
        Dim SlideFabInstance As SlideFabTaskPaneInstance = Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND)
        ' Runs before SlideFabInstance.WB is read for the dialog, so a workbook it opens is the
        ' one passed to MakePreparation.
        SlideFabInstance.OpenSourceWorkbookAutomatically()

        Dim PageSetup As PowerPoint.PageSetup = Globals.ThisAddIn.Application.ActiveWindow.Presentation.PageSetup
        ' The slide size from the page setup goes into the shared Statistics fields before the
        ' dialog starts.
        Statistics.ImageEmptyHeight = PageSetup.SlideHeight
        Statistics.ImageEmptyWidth = PageSetup.SlideWidth

        Dim MakeWindow As MakePreparation = Nothing
        Try
            MakeWindow = New MakePreparation(My.Settings.Locale, SlideFabInstance.AM, Globals.ThisAddIn.Application.ActiveWindow.Presentation, Globals.ThisAddIn.LicenseValidation, SlideFabInstance.WB, SlideFabInstance.Log, SlideFabInstance.IsAtLeastOffice365or2019)
            MakeWindow.ShowDialog()
        Catch ex As Exception
            ' On any failure the OLE message filter is revoked first, then the dialog is closed,
            ' the crash message is shown and both applications are ended.
            OleMessageFilter.Revoke()
            If Not IsNothing(MakeWindow) Then
                ' ForceClose sits in its own Try so a failure while closing cannot stop the crash
                ' message and the termination that follow.
                Try
                    MakeWindow.ForceClose()
                Catch ex2 As Exception
                    ' DO NOTHING HERE
                End Try
            End If
            Dim PanicBox As New RenleDex.MessageBox(My.Resources.TotalCrashTitle, My.Resources.TotalCrashMessage, 30000)
            PanicBox.ShowDialog()
            TerminateApplication()
        End Try
    End Sub

    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Private Sub BPreFlight_Click(sender As Object, e As RibbonControlEventArgs) Handles TBPreflight.Click
        ' Only checking the toggle opens the source workbook and applies the single-pane hiding;
        ' unchecking just hides the preflight pane.
        If TBPreflight.Checked Then
            Dim SlideFabInstance As SlideFabTaskPaneInstance = Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND)
            SlideFabInstance.OpenSourceWorkbookAutomatically()
            If Not SlideFabControls.ProjectSettings.Multipane AndAlso TBPreflight.Checked Then
                With Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND)
                    If .PaneAutomation.Visible Then .PaneAutomation.Visible = False
                    If .PaneSlidesShapes.Visible Then .PaneSlidesShapes.Visible = False
                End With
            End If
        End If
        Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND).PanePreflight.Visible = TBPreflight.Checked
    End Sub

    ''' <summary>
    ''' Each step has its own Try so a failure in one never skips the next: Excel is killed,
    ''' PowerPoint is asked to quit, and KillPowerPoint still runs whether Quit returned or threw.
    ''' </summary>
    Private Sub TerminateApplication()
        Try
            KillExcel()
        Catch ex As Exception
            ' DO NOTHING HERE
        End Try
        Try
            Globals.ThisAddIn.Application.Quit()
        Catch ex As Exception
            ' DO NOTHING HERE
        End Try
        Try
            KillPowerPoint()
        Catch ex As Exception
            ' DO NOTHING HERE
        End Try
    End Sub

    Private Sub BKey_Click(sender As Object, e As RibbonControlEventArgs) Handles BKey.Click
        Globals.ThisAddIn.ShowLicenseSetup(False)
    End Sub

    Private Sub BPreferences_Click(sender As Object, e As RibbonControlEventArgs) Handles BPreferences.Click
        Dim Preferences As New Preferences(My.Settings.Locale)
        Preferences.ShowDialog()
    End Sub

    Private Sub SlideFabRibbon_Load(sender As Object, e As RibbonUIEventArgs) Handles MyBase.Load
        ' Only "en-US" and "de-DE" map to dropdown entries; any other stored locale leaves the
        ' selection as it is.
        Select Case My.Settings.Locale
            Case "en-US"
                GLanguage.SelectedItemIndex = 0
            Case "de-DE"
                GLanguage.SelectedItemIndex = 1
        End Select
        SetLanguage()
        ' Must follow SetLanguage, which would otherwise overwrite the state label that this sets.
        SBExcelSelect_SetReady()
    End Sub

    Private Sub BAbout_Click(sender As Object, e As RibbonControlEventArgs) Handles BAbout.Click
        ' The browser is opened only on Yes; a failing Process.Start is ignored.
        If (MsgBox(My.Resources.AboutText, MsgBoxStyle.YesNo, "SlideFab") = MsgBoxResult.Yes) Then
            Try
                Process.Start("https://vendor.example/?utm_source=slidefab2&utm_medium=about")
            Catch ex As Exception
                ' do nothing
            End Try
        End If
    End Sub

    Private Sub BHelp_Click(sender As Object, e As RibbonControlEventArgs) Handles BHelp.Click
        Try
            Process.Start("https://vendor.example/documentation/?utm_source=slidefab2&utm_medium=help")
        Catch ex As Exception
            ' do nothing
        End Try
    End Sub

    Private Sub BVideos_Click(sender As Object, e As RibbonControlEventArgs) Handles BVideos.Click
        Try
            Process.Start("http://videos.vendor.example")
        Catch ex As Exception
            ' do nothing
        End Try
    End Sub

    Private Sub GLanguage_Click(sender As Object, e As RibbonControlEventArgs) Handles GLanguage.Click
        ' Any index other than 0 or 1 falls back to "en-US".
        Dim Locale As String = "en-US"
        Select Case GLanguage.SelectedItemIndex
            Case 0
                Locale = "en-US"
            Case 1
                Locale = "de-DE"
        End Select

        ' The choice is saved first, then the UI culture is switched so that RefreshLocale and
        ' SetLanguage read the new language's resources.
        My.Settings.Locale = Locale
        My.Settings.Save()
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.GetCultureInfo(Locale)
        Globals.ThisAddIn.RefreshLocale()
        SetLanguage()
        ' SetLanguage leaves the split button on a label no state matches; the active window's
        ' state is shown again.
        Globals.ThisAddIn.RefreshRibbon()
    End Sub

    Private Sub BTileWindowsHorizontalPX_Click(sender As Object, e As RibbonControlEventArgs) Handles BTileWindowsHorizontalPX.Click, BTileWindowsHorizontalXP.Click
        ' Nothing moves unless Excel is running, the instance has a workbook name, and
        ' GetActiveXls finds an application for it.
        If ApplicationFunctions.IsXLSApplicationRunning() Then
            Dim PPHandle As IntPtr = Globals.ThisAddIn.Application.HWND
            Dim SlideFabInstance As SlideFabTaskPaneInstance = Globals.ThisAddIn.SlideFabTaskPaneInstances(Globals.ThisAddIn.Application.ActiveWindow.HWND)
            Dim XLSHandle As IntPtr

            ' In VB, comparing a String with Nothing treats Nothing as an empty string, so both a
            ' null and an empty name skip tiling.
            If SlideFabInstance.WorkbookName <> Nothing Then
                ' The XLS Handle must be set before the swapping because of the button identification
                Dim TmpXlsApp As Excel.Application = Globals.ThisAddIn.GetActiveXls(SlideFabInstance.WorkbookName)
                If Not IsNothing(TmpXlsApp) Then
                    XLSHandle = TmpXlsApp.Hwnd

                    ' PPHandle always goes to the left half; for BTileWindowsHorizontalXP the swap
                    ' puts the Excel handle there, for example Excel on the left and PowerPoint on
                    ' the right.
                    If sender Is BTileWindowsHorizontalXP Then Swap(PPHandle, XLSHandle)

                    ' Show command 1 restores a minimized or maximized window to normal state so
                    ' that MoveWindow can size it.
                    ShowWindow(PPHandle, 1)
                    ' Half the working width is rounded down: with a width of 1921 each window
                    ' gets 960 pixels, the right one starts at x = 960, and the last column stays
                    ' unused.
                    MoveWindow(PPHandle, 0, 0, CInt(Math.Floor(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width / 2)), System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height, True)
                    BringWindowToTop(PPHandle)

                    ShowWindow(XLSHandle, 1)
                    MoveWindow(XLSHandle, CInt(Math.Floor(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width / 2)), 0, CInt(Math.Floor(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width / 2)), System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height, True)
                    BringWindowToTop(XLSHandle)
                End If
            End If
        End If
    End Sub

    Private Sub CBOpenExcelFileAutomatically_Click(sender As Object, e As RibbonControlEventArgs) Handles CBOpenExcelFileAutomatically.Click
        ' The setting is stored per presentation as the tag text "True" or "False".
        WriteTag(ActivePresentation, "SLIDEFAB_OPENEXCELSOURCEAUTOMATICALLY", CBOpenExcelFileAutomatically.Checked.ToString)
    End Sub

    ''' <summary>
    ''' Sets only the label; the image set by the last Open or Closed call stays in place.
    ''' </summary>
    Public Sub SBExcelSelect_SetReady()
        SBExcelSelect.Label = My.Resources.SlideFabRibbonButtonOpenExcel_Ready
    End Sub

    Public Sub SBExcelSelect_SetOpen()
        SBExcelSelect.Label = My.Resources.SlideFabRibbonButtonOpenExcel_Open
        Dim FolderImage As Drawing.Image = My.Resources.folder_open
        ' Black pixels of the open-folder icon are replaced by the given RGB color so that the
        ' open state can be told apart at a glance.
        SBExcelSelect.Image = ReplaceColors(FolderImage, PrepareColorReplacement(Drawing.Color.Black, Drawing.Color.FromArgb(69, 251, 181), ListColors(FolderImage)))
    End Sub

    Public Sub SBExcelSelect_SetClosed()
        SBExcelSelect.Label = My.Resources.SlideFabRibbonButtonOpenExcel_Closed
        Dim FolderImage As Drawing.Image = My.Resources.folder
        ' Same recoloring on the closed-folder icon with a different color, marking the closed
        ' state.
        SBExcelSelect.Image = ReplaceColors(FolderImage, PrepareColorReplacement(Drawing.Color.Black, Drawing.Color.FromArgb(255, 145, 140), ListColors(FolderImage)))
    End Sub

    Public Sub Enable()
        SetEnabledState(True)
    End Sub

    Public Sub Disable()
        SetEnabledState(False)
    End Sub

    ''' <summary>
    ''' Only these six controls follow the state; the tool and general buttons stay usable while the
    ''' ribbon is disabled.
    ''' </summary>
    Private Sub SetEnabledState(state As Boolean)
        SBExcelSelect.Enabled = state
        TBAdvanced.Enabled = state
        TBPreflight.Enabled = state
        TBSlidesShapes.Enabled = state
        TBAutomation.Enabled = state
        BMake.Enabled = state
    End Sub

    Private Sub BReadFiles_Click(sender As Object, e As RibbonControlEventArgs) Handles BReadFiles.Click
        ' The file list is built from the folder of the active presentation.
        Dim FileList As New FileList(My.Settings.Locale, ActivePresentation.Path)
        FileList.ShowDialog()
    End Sub

    Private Sub BLinkList_Click(sender As Object, e As RibbonControlEventArgs) Handles BLinkList.Click
        Dim LinkList As New LinkList(My.Settings.Locale, ActivePresentation)
        LinkList.ShowDialog()
    End Sub

    Private Sub BKillExcel_Click(sender As Object, e As RibbonControlEventArgs) Handles BKillExcel.Click
        ' Excel is killed only after the user confirms with Yes.
        If MsgBoxResult.Yes = MsgBox(My.Resources.KillExcelQuestion, MsgBoxStyle.YesNo, My.Resources.SlideFabRibbonButtonKillExcel) Then KillExcel()
    End Sub

#End Region
End Class
