Partial Class SlideFabRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SlideFabRibbon))
        Dim RibbonDropDownItem1 As Microsoft.Office.Tools.Ribbon.RibbonDropDownItem = Me.Factory.CreateRibbonDropDownItem()
        Dim RibbonDropDownItem2 As Microsoft.Office.Tools.Ribbon.RibbonDropDownItem = Me.Factory.CreateRibbonDropDownItem()
        Me.SlideFab = Me.Factory.CreateRibbonTab()
        Me.GWelcome = Me.Factory.CreateRibbonGroup()
        Me.BStartHere = Me.Factory.CreateRibbonButton()
        Me.GControl = Me.Factory.CreateRibbonGroup()
        Me.SBExcelSelect = Me.Factory.CreateRibbonSplitButton()
        Me.BExcelSelect = Me.Factory.CreateRibbonButton()
        Me.BExcelOpen = Me.Factory.CreateRibbonButton()
        Me.BExcelCapture = Me.Factory.CreateRibbonButton()
        Me.CBOpenExcelFileAutomatically = Me.Factory.CreateRibbonCheckBox()
        Me.TBAutomation = Me.Factory.CreateRibbonToggleButton()
        Me.TBSlidesShapes = Me.Factory.CreateRibbonToggleButton()
        Me.TBAdvanced = Me.Factory.CreateRibbonToggleButton()
        Me.TBPreflight = Me.Factory.CreateRibbonToggleButton()
        Me.BMake = Me.Factory.CreateRibbonButton()
        Me.GTile = Me.Factory.CreateRibbonGroup()
        Me.BTileWindowsHorizontalXP = Me.Factory.CreateRibbonButton()
        Me.BTileWindowsHorizontalPX = Me.Factory.CreateRibbonButton()
        Me.GTools = Me.Factory.CreateRibbonGroup()
        Me.BReadFiles = Me.Factory.CreateRibbonButton()
        Me.BLinkList = Me.Factory.CreateRibbonButton()
        Me.BKillExcel = Me.Factory.CreateRibbonButton()
        Me.GGeneral = Me.Factory.CreateRibbonGroup()
        Me.BPreferences = Me.Factory.CreateRibbonButton()
        Me.BKey = Me.Factory.CreateRibbonButton()
        Me.BHelp = Me.Factory.CreateRibbonButton()
        Me.BVideos = Me.Factory.CreateRibbonButton()
        Me.BAbout = Me.Factory.CreateRibbonButton()
        Me.GLanguage = Me.Factory.CreateRibbonGallery()
        Me.MSettings = Me.Factory.CreateRibbonMenu()
        Me.BExportSettings = Me.Factory.CreateRibbonButton()
        Me.BImportSettings = Me.Factory.CreateRibbonButton()
        Me.BPurge = Me.Factory.CreateRibbonButton()
        Me.SlideFab.SuspendLayout()
        Me.GWelcome.SuspendLayout()
        Me.GControl.SuspendLayout()
        Me.GTile.SuspendLayout()
        Me.GTools.SuspendLayout()
        Me.GGeneral.SuspendLayout()
        Me.SuspendLayout()
        '
        'SlideFab
        '
        Me.SlideFab.Groups.Add(Me.GWelcome)
        Me.SlideFab.Groups.Add(Me.GControl)
        Me.SlideFab.Groups.Add(Me.GTile)
        Me.SlideFab.Groups.Add(Me.GTools)
        Me.SlideFab.Groups.Add(Me.GGeneral)
        Me.SlideFab.Label = "SlideFab 2"
        Me.SlideFab.Name = "SlideFab"
        '
        'GWelcome
        '
        Me.GWelcome.Items.Add(Me.BStartHere)
        Me.GWelcome.Label = "XWelcome"
        Me.GWelcome.Name = "GWelcome"
        '
        'BStartHere
        '
        Me.BStartHere.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.BStartHere.Image = My.Resources.Resources.SlideFab_Logo_256_transparent
        Me.BStartHere.Label = "XStartHere"
        Me.BStartHere.Name = "BStartHere"
        Me.BStartHere.ShowImage = True
        '
        'GControl
        '
        Me.GControl.Items.Add(Me.SBExcelSelect)
        Me.GControl.Items.Add(Me.TBAutomation)
        Me.GControl.Items.Add(Me.TBSlidesShapes)
        Me.GControl.Items.Add(Me.TBAdvanced)
        Me.GControl.Items.Add(Me.TBPreflight)
        Me.GControl.Items.Add(Me.BMake)
        Me.GControl.Label = "Control"
        Me.GControl.Name = "GControl"
        '
        'SBExcelSelect
        '
        Me.SBExcelSelect.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.SBExcelSelect.Image = CType(resources.GetObject("SBExcelSelect.Image"), System.Drawing.Image)
        Me.SBExcelSelect.Items.Add(Me.BExcelSelect)
        Me.SBExcelSelect.Items.Add(Me.BExcelOpen)
        Me.SBExcelSelect.Items.Add(Me.BExcelCapture)
        Me.SBExcelSelect.Items.Add(Me.CBOpenExcelFileAutomatically)
        Me.SBExcelSelect.Label = "XOpen Excel File"
        Me.SBExcelSelect.Name = "SBExcelSelect"
        '
        'BExcelSelect
        '
        Me.BExcelSelect.Image = My.Resources.Resources.SlideFab_FolderStructure
        Me.BExcelSelect.Label = "XSelectExcel"
        Me.BExcelSelect.Name = "BExcelSelect"
        Me.BExcelSelect.ShowImage = True
        '
        'BExcelOpen
        '
        Me.BExcelOpen.Image = My.Resources.Resources.folder_open
        Me.BExcelOpen.Label = "XOpenExcel"
        Me.BExcelOpen.Name = "BExcelOpen"
        Me.BExcelOpen.ShowImage = True
        '
        'BExcelCapture
        '
        Me.BExcelCapture.Image = My.Resources.Resources.paperclip
        Me.BExcelCapture.Label = "XCaptureExcel"
        Me.BExcelCapture.Name = "BExcelCapture"
        Me.BExcelCapture.ShowImage = True
        '
        'CBOpenExcelFileAutomatically
        '
        Me.CBOpenExcelFileAutomatically.Label = "Open Automatically"
        Me.CBOpenExcelFileAutomatically.Name = "CBOpenExcelFileAutomatically"
        '
        'TBAutomation
        '
        Me.TBAutomation.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TBAutomation.Image = My.Resources.Resources.repeat
        Me.TBAutomation.Label = "XReplication"
        Me.TBAutomation.Name = "TBAutomation"
        Me.TBAutomation.ShowImage = True
        '
        'TBSlidesShapes
        '
        Me.TBSlidesShapes.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TBSlidesShapes.Image = My.Resources.Resources.link
        Me.TBSlidesShapes.Label = "XSlide Link"
        Me.TBSlidesShapes.Name = "TBSlidesShapes"
        Me.TBSlidesShapes.ShowImage = True
        '
        'TBAdvanced
        '
        Me.TBAdvanced.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TBAdvanced.Image = My.Resources.Resources.wrench
        Me.TBAdvanced.Label = "XAdvanced"
        Me.TBAdvanced.Name = "TBAdvanced"
        Me.TBAdvanced.ShowImage = True
        '
        'TBPreflight
        '
        Me.TBPreflight.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TBPreflight.Image = My.Resources.Resources.radar_regular
        Me.TBPreflight.Label = "XPreflight"
        Me.TBPreflight.Name = "TBPreflight"
        Me.TBPreflight.ShowImage = True
        '
        'BMake
        '
        Me.BMake.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.BMake.Image = My.Resources.Resources.play
        Me.BMake.Label = "XMake"
        Me.BMake.Name = "BMake"
        Me.BMake.ShowImage = True
        '
        'GTile
        '
        Me.GTile.Items.Add(Me.BTileWindowsHorizontalXP)
        Me.GTile.Items.Add(Me.BTileWindowsHorizontalPX)
        Me.GTile.Label = "XTileWindows"
        Me.GTile.Name = "GTile"
        '
        'BTileWindowsHorizontalXP
        '
        Me.BTileWindowsHorizontalXP.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.BTileWindowsHorizontalXP.Image = My.Resources.Resources.SlideFab_TileWindows_XP
        Me.BTileWindowsHorizontalXP.Label = " "
        Me.BTileWindowsHorizontalXP.Name = "BTileWindowsHorizontalXP"
        Me.BTileWindowsHorizontalXP.ShowImage = True
        '
        'BTileWindowsHorizontalPX
        '
        Me.BTileWindowsHorizontalPX.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.BTileWindowsHorizontalPX.Image = My.Resources.Resources.SlideFab_TileWindows_PX
        Me.BTileWindowsHorizontalPX.Label = " "
        Me.BTileWindowsHorizontalPX.Name = "BTileWindowsHorizontalPX"
        Me.BTileWindowsHorizontalPX.ShowImage = True
        '
        'GTools
        '
        Me.GTools.Items.Add(Me.BReadFiles)
        Me.GTools.Items.Add(Me.BLinkList)
        Me.GTools.Items.Add(Me.BKillExcel)
        Me.GTools.Label = "Group1"
        Me.GTools.Name = "GTools"
        '
        'BReadFiles
        '
        Me.BReadFiles.Image = My.Resources.Resources.align_justify
        Me.BReadFiles.Label = "XReadFiles"
        Me.BReadFiles.Name = "BReadFiles"
        Me.BReadFiles.ShowImage = True
        '
        'BLinkList
        '
        Me.BLinkList.Image = My.Resources.Resources.external_link
        Me.BLinkList.Label = "XLinkList"
        Me.BLinkList.Name = "BLinkList"
        Me.BLinkList.ShowImage = True
        '
        'BKillExcel
        '
        Me.BKillExcel.Image = My.Resources.Resources.scythe
        Me.BKillExcel.Label = "XKillExcel"
        Me.BKillExcel.Name = "BKillExcel"
        Me.BKillExcel.ShowImage = True
        '
        'GGeneral
        '
        Me.GGeneral.Items.Add(Me.BPreferences)
        Me.GGeneral.Items.Add(Me.BKey)
        Me.GGeneral.Items.Add(Me.BHelp)
        Me.GGeneral.Items.Add(Me.BVideos)
        Me.GGeneral.Items.Add(Me.BAbout)
        Me.GGeneral.Items.Add(Me.GLanguage)
        Me.GGeneral.Items.Add(Me.MSettings)
        Me.GGeneral.Label = "General"
        Me.GGeneral.Name = "GGeneral"
        '
        'BPreferences
        '
        Me.BPreferences.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.BPreferences.Image = My.Resources.Resources.sliders_h
        Me.BPreferences.Label = "XPreferences"
        Me.BPreferences.Name = "BPreferences"
        Me.BPreferences.ShowImage = True
        '
        'BKey
        '
        Me.BKey.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.BKey.Image = My.Resources.Resources.key
        Me.BKey.Label = "XKey"
        Me.BKey.Name = "BKey"
        Me.BKey.ShowImage = True
        '
        'BHelp
        '
        Me.BHelp.Image = My.Resources.Resources.question_square
        Me.BHelp.Label = "XHelp"
        Me.BHelp.Name = "BHelp"
        Me.BHelp.ShowImage = True
        '
        'BVideos
        '
        Me.BVideos.Image = CType(resources.GetObject("BVideos.Image"), System.Drawing.Image)
        Me.BVideos.Label = "BVideos"
        Me.BVideos.Name = "BVideos"
        Me.BVideos.ShowImage = True
        '
        'BAbout
        '
        Me.BAbout.Image = My.Resources.Resources.info_square
        Me.BAbout.Label = "XAbout"
        Me.BAbout.Name = "BAbout"
        Me.BAbout.ShowImage = True
        '
        'GLanguage
        '
        Me.GLanguage.ColumnCount = 1
        Me.GLanguage.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.GLanguage.Image = My.Resources.Resources.language
        Me.GLanguage.ItemImageSize = New System.Drawing.Size(36, 24)
        RibbonDropDownItem1.Image = My.Resources.Resources.English
        RibbonDropDownItem1.Label = "English"
        RibbonDropDownItem2.Image = My.Resources.Resources.German
        RibbonDropDownItem2.Label = "German"
        Me.GLanguage.Items.Add(RibbonDropDownItem1)
        Me.GLanguage.Items.Add(RibbonDropDownItem2)
        Me.GLanguage.Label = "XLanguage"
        Me.GLanguage.Name = "GLanguage"
        Me.GLanguage.ShowImage = True
        '
        'MSettings
        '
        Me.MSettings.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.MSettings.Image = CType(resources.GetObject("MSettings.Image"), System.Drawing.Image)
        Me.MSettings.Items.Add(Me.BExportSettings)
        Me.MSettings.Items.Add(Me.BImportSettings)
        Me.MSettings.Items.Add(Me.BPurge)
        Me.MSettings.Label = "XSettings"
        Me.MSettings.Name = "MSettings"
        Me.MSettings.ShowImage = True
        Me.MSettings.Visible = False
        '
        'BExportSettings
        '
        Me.BExportSettings.Image = My.Resources.Resources.inbox_out
        Me.BExportSettings.Label = "Export Settings"
        Me.BExportSettings.Name = "BExportSettings"
        Me.BExportSettings.ShowImage = True
        '
        'BImportSettings
        '
        Me.BImportSettings.Image = My.Resources.Resources.inbox_in
        Me.BImportSettings.Label = "Import Settings"
        Me.BImportSettings.Name = "BImportSettings"
        Me.BImportSettings.ShowImage = True
        '
        'BPurge
        '
        Me.BPurge.Image = My.Resources.Resources.trash
        Me.BPurge.Label = "Purge Embedded Settings"
        Me.BPurge.Name = "BPurge"
        Me.BPurge.ShowImage = True
        '
        'SlideFabRibbon
        '
        Me.Name = "SlideFabRibbon"
        Me.RibbonType = "Microsoft.PowerPoint.Presentation"
        Me.Tabs.Add(Me.SlideFab)
        Me.SlideFab.ResumeLayout(False)
        Me.SlideFab.PerformLayout()
        Me.GWelcome.ResumeLayout(False)
        Me.GWelcome.PerformLayout()
        Me.GControl.ResumeLayout(False)
        Me.GControl.PerformLayout()
        Me.GTile.ResumeLayout(False)
        Me.GTile.PerformLayout()
        Me.GTools.ResumeLayout(False)
        Me.GTools.PerformLayout()
        Me.GGeneral.ResumeLayout(False)
        Me.GGeneral.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SlideFab As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents GControl As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents TBAutomation As Microsoft.Office.Tools.Ribbon.RibbonToggleButton
    Friend WithEvents TBSlidesShapes As Microsoft.Office.Tools.Ribbon.RibbonToggleButton
    Friend WithEvents TBAdvanced As Microsoft.Office.Tools.Ribbon.RibbonToggleButton
    Friend WithEvents GGeneral As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents BKey As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BHelp As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BAbout As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BPreferences As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents MSettings As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents BExportSettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BImportSettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BPurge As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents GLanguage As Microsoft.Office.Tools.Ribbon.RibbonGallery
    Friend WithEvents BTileWindowsHorizontalPX As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BMake As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents SBExcelSelect As Microsoft.Office.Tools.Ribbon.RibbonSplitButton
    Friend WithEvents CBOpenExcelFileAutomatically As Microsoft.Office.Tools.Ribbon.RibbonCheckBox
    Friend WithEvents GTile As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents BTileWindowsHorizontalXP As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents GWelcome As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents BStartHere As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BExcelSelect As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BExcelOpen As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BExcelCapture As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BVideos As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents GTools As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents BReadFiles As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BLinkList As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BKillExcel As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents TBPreflight As Microsoft.Office.Tools.Ribbon.RibbonToggleButton
End Class

Partial Class ThisRibbonCollection

    <System.Diagnostics.DebuggerNonUserCode()>
    Friend ReadOnly Property SlideFabRibbon() As SlideFabRibbon
        Get
            Return Me.GetRibbon(Of SlideFabRibbon)()
        End Get
    End Property
End Class
