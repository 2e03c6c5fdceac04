Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  Strongly typed access to the strings (English, German in Resources.de-DE.resx) and bitmaps in Resources.resx.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SlideFab2.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = Value
            End Set
        End Property

        Friend ReadOnly Property AboutText() As String
            Get
                Return ResourceManager.GetString("AboutText", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CouldNotFindOpenWorkbook() As String
            Get
                Return ResourceManager.GetString("CouldNotFindOpenWorkbook", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExcelFormulaBarWarning() As String
            Get
                Return ResourceManager.GetString("ExcelFormulaBarWarning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property KillExcelQuestion() As String
            Get
                Return ResourceManager.GetString("KillExcelQuestion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OpenExcelSourceNotFoundMessage() As String
            Get
                Return ResourceManager.GetString("OpenExcelSourceNotFoundMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OpeningExcel() As String
            Get
                Return ResourceManager.GetString("OpeningExcel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PPTTaskPaneNameAdvanced() As String
            Get
                Return ResourceManager.GetString("PPTTaskPaneNameAdvanced", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PPTTaskPaneNameAutomation() As String
            Get
                Return ResourceManager.GetString("PPTTaskPaneNameAutomation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PPTTaskPaneNamePreflight() As String
            Get
                Return ResourceManager.GetString("PPTTaskPaneNamePreflight", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PPTTaskPaneNameSlidesShapes() As String
            Get
                Return ResourceManager.GetString("PPTTaskPaneNameSlidesShapes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SaveExcelReminder() As String
            Get
                Return ResourceManager.GetString("SaveExcelReminder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabReadFilesButtonLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabReadFilesButtonLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtenStartHere() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtenStartHere", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonAboutLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonAboutLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonAdvancedLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonAdvancedLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonAutomationLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonAutomationLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonExcelCapture() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonExcelCapture", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonExcelOpen() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonExcelOpen", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonExcelSelect() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonExcelSelect", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonExportSettingsLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonExportSettingsLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonHelpLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonHelpLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonImportSettingsLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonImportSettingsLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonKeyLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonKeyLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonKillExcel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonKillExcel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonLanguage() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonLanguage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonLinkListLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonLinkListLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonMakeLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonMakeLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonOpenExcel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonOpenExcel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonOpenExcel_Closed() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonOpenExcel_Closed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonOpenExcel_Open() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonOpenExcel_Open", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonOpenExcel_Ready() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonOpenExcel_Ready", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonPreferencesLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonPreferencesLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonPreflightLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonPreflightLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonPurgeLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonPurgeLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonSlidesShapesLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonSlidesShapesLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonButtonVideosLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonButtonVideosLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonCheckBoxOpenExcelAutomaticallyLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonCheckBoxOpenExcelAutomaticallyLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonGroupControlLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonGroupControlLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonGroupGeneralLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonGroupGeneralLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonGroupTileWindows() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonGroupTileWindows", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonGroupToolsLabel() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonGroupToolsLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SlideFabRibbonGroupWelcome() As String
            Get
                Return ResourceManager.GetString("SlideFabRibbonGroupWelcome", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property StartExcelRequired() As String
            Get
                Return ResourceManager.GetString("StartExcelRequired", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TotalCrashMessage() As String
            Get
                Return ResourceManager.GetString("TotalCrashMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TotalCrashTitle() As String
            Get
                Return ResourceManager.GetString("TotalCrashTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property align_justify() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("align_justify", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property English() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("English", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property external_link() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("external_link", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property folder() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("folder", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property folder_open() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("folder_open", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property German() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("German", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property inbox_in() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("inbox_in", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property inbox_out() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("inbox_out", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property info_square() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("info_square", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property key() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("key", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property language() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("language", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property link() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("link", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property paperclip() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("paperclip", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property play() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("play", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property question_square() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("question_square", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property radar_regular() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("radar_regular", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property repeat() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("repeat", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property scythe() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("scythe", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SlideFab_FolderStructure() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("SlideFab_FolderStructure", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SlideFab_Logo_256_transparent() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("SlideFab_Logo_256_transparent", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SlideFab_TileWindows_PX() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("SlideFab_TileWindows_PX", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SlideFab_TileWindows_XP() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("SlideFab_TileWindows_XP", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sliders_h() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sliders_h", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property trash() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("trash", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property wrench() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("wrench", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
