' Runs a generation pass that fills a PowerPoint template from an Excel workbook, once for each
' variant value listed in the workbook. It also offers a PreFlight dry pass over the same
' variants. Make first puts Excel and PowerPoint into an unattended state. It then opens the
' output from a saved copy of the template, empties and tags its slides as input slides, and gives
' each variant to a VariantMaker that holds this instance as AM. Afterwards, partition files are
' merged back and input slides removed, and the result is optionally sorted, sectioned and split
' before saving and restoring each changed setting.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Runtime.InteropServices

Imports GarveVio

Public Class AutomationMaker

    ''' <summary>
    ''' Read from application settings once in the constructor and handed to LoadLicense at the
    ''' start of every Make run.
    ''' </summary>
    Private ReadOnly m_LicenseKey As String

    ''' <summary>
    ''' Restores registry options that an earlier run left changed, upgrades the settings file with
    ''' retries and stores licenseValidation; the OLE filter is held only while the constructor
    ''' runs.
    ''' </summary>
    Sub New(officeVersion As String, isAtLeastOffice365or2019 As Boolean, ByRef licenseValidation As LicenseValidation, Optional quiet As Boolean = False)
        'redirecting OLE calls to prevent freezing on rare occasions if Powerpoint is called by Excel/VBA

        OleMessageFilter.Register()

        'Load the license key for openXML for SlideFab if it's available
        m_LicenseKey = My.Settings.LicenseKey

        Me.IsAtLeastOffice365or2019 = isAtLeastOffice365or2019

        'First restore Powerpoint's original registry settings for AutoSave and AutoRecovery if SlideFab had to change them in the last run
        '(SlideFab changes these settings for, amongst others, performance reasons)
        'If SlideFab was closed unexpectedly in the last run, these settings might still reflect the temporary changes of the last session. Reset to original values.
        If My.Settings.LastPowerpointAutosaveEnabled <> 0 Then

            ' LastPowerpointAutosaveEnabled is 1 when auto-recovery was on before the earlier run
            ' and -1 when it was off, so its sign picks the value written back; 0 means nothing is
            ' pending and skips this whole block.
            If My.Settings.LastPowerpointAutosaveEnabled > 0 Then
                Dim result As Integer
                result = PowerpointFunctions.SetPowerpointRegistryOption(officeVersion, "SaveAutoRecoveryInfo", 1)
            Else
                Dim result As Integer
                result = PowerpointFunctions.SetPowerpointRegistryOption(officeVersion, "SaveAutoRecoveryInfo", 0)
            End If
            Dim result2 As Integer


            ' KeepUnsavedChanges is written back with the raw stored value, with no sign mapping,
            ' because Make stores the value it reads unchanged.
            result2 = PowerpointFunctions.SetPowerpointRegistryOption(officeVersion, "KeepUnsavedChanges", My.Settings.LastPPTKeepUnsavedChanges)

            ' Clearing the marker to 0 and saving records that the restore is done, so the next
            ' start does not repeat it.
            My.Settings.LastPowerpointAutosaveEnabled = 0
            My.Settings.Save()
        End If

        'check if app.config is consistent with the currently installed version of SlideFab. If not, automatically upgrade settings using My.Settings.Upgrade. Just to be sure, try this 10 times (or until it succeeds).
        'this entire procedure has a bit of technical dept - there is probably a better way to access and automatically upgrade the application configuration
        Dim DidNotSucceedHere As Boolean
        ' The loop ends once an Upgrade and Save pair runs without a ConfigurationException, or
        ' after the pass in which i reaches 11. Because i is 0 on the first pass and is tested
        ' only after incrementing, there are at most eleven attempts.
        Dim i As Long = 0
        Do
            DidNotSucceedHere = True

            Try
                My.Settings.Upgrade()
                My.Settings.Save()
            Catch cfgErrosException As Configuration.ConfigurationException
                'If this function is called, this is an unsolved and hard issue with the configuration file. You cannot do much here than Reset the settings / delete the configuration file.

                'Firstly, this is an error message configuration issue. The actual exception is further nested.
                DidNotSucceedHere = False 'this makes the do repeat
                Dim FilenameConfig As String
                ' The file name comes from the exception itself when it is a
                ' ConfigurationErrorsException that carries one; otherwise it comes from the inner
                ' exception, which this cast takes to be a ConfigurationErrorsException.
                If (New Configuration.ConfigurationErrorsException()).GetType().IsInstanceOfType(cfgErrosException) AndAlso cfgErrosException.Filename <> Nothing Then
                    FilenameConfig = cfgErrosException.Filename
                Else
                    FilenameConfig = CType(cfgErrosException.InnerException, Configuration.ConfigurationErrorsException).Filename
                End If

                'try to delete file
                If IO.File.Exists(FilenameConfig) Then
                    Try
                        ' Deleting the broken file lets the next Upgrade pass start from defaults;
                        ' if the delete fails, the user gets two messages and the constructor
                        ' returns at once.
                        IO.File.Delete(FilenameConfig)
                    Catch ex As Exception
                        MsgBox("There was an error with the configuration file. The typical solution to delete it failed: " & vbNewLine & FilenameConfig)
                        MsgBox("SlideFab might won't work as expected until this issue is resolved.")
                        Exit Sub
                    End Try
                End If


            End Try
            i += 1
        Loop Until DidNotSucceedHere = True Or i > 10


        ' LoadLicense later writes its result into LicenseValidatedInternal of this object, so the
        ' caller's instance sees the licence state.
        Me.LicenseValidation = licenseValidation

        ' Make registers the filter again for its own run and revokes it at its end.
        OleMessageFilter.Revoke()
    End Sub

    ''' <summary>
    ''' A key that is Nothing or empty compares equal to Nothing under Visual Basic string
    ''' comparison, so in either case the licence state is left as it was.
    ''' </summary>
    Sub LoadLicense(LicenseKey As String)
        If LicenseKey <> Nothing Then
            Me.LicenseValidation.LicenseValidatedInternal = Licensee.LoadLicense(LicenseKey, "SlideFab 2")
        End If
    End Sub

    ''' <summary>
    ''' Labels each path in TempFileNames so CloseAndDeleteUnusedPresentations can close and delete
    ''' one kind at a time; Make registers its own temp files as normal and cleans thinkcell entries
    ''' after each variant.
    ''' </summary>
    Public Enum TempFileType
        thinkcell
        normal
    End Enum

    ''' <summary>
    ''' Compared with the ResultType of LicenseValidation.LicenseValidatedInternal: a valid licence
    ''' is the full version, every other result the limited one.
    ''' </summary>
    Public Enum AM_ValidationResultType
        FullVersion = Licensee.LicenseActionResultType.Valid
    End Enum

#Region "AutomationMaker Properties"


    Public Shared Property LastPowerpointAutosaveEnabled As Integer
    Public Shared Property LastPPTKeepUnsavedChanges As Integer

    ''' <summary>
    ''' Registry value names passed to PowerpointFunctions; Make sets both to 0 for the run and
    ''' writes the values it read back afterwards.
    ''' </summary>
    Public Const autoRecoveryName As String = "SaveAutoRecoveryInfo"
    Public Const KeepUnsavedChangesName As String = "KeepUnsavedChanges"
    Public Const slideFabLiteVariantMaxShapesLinked As Integer = 2
    ''' <summary>
    ''' COM add-in name that Make looks up in Excel, and also one of the PowerPoint add-ins that
    ''' Make leaves enabled while disabling the others.
    ''' </summary>
    Public Const thinkcellAddinName As String = "thinkcell.addin"

    ''' <summary>
    ''' Number of generated slides per partition file. Make adds the template slide count to it to
    ''' form OutputPresentationPartitionSizeInSlidesWithInputSlides, the last slide index read back
    ''' from each partition.
    ''' </summary>
    Public Property OutputPresentationPartitionSizeInSlides As Integer = 100

    Private _PresentationOpenCallback As PresentationOpenFunction

    ''' <summary>
    ''' Invoked once at the end of Make with the saved output path, and only when the output was
    ''' saved under its final name.
    ''' </summary>
    Delegate Sub PresentationOpenFunction(filename As String)

    Public Property PresentationOpenCallback As PresentationOpenFunction
        Get
            Return _PresentationOpenCallback
        End Get
        Set(ByVal value As PresentationOpenFunction)
            _PresentationOpenCallback = value
        End Set
    End Property


    Dim _OutputPresentationPartitionSizeInSlidesWithInputSlides As Integer

    ''' <summary>
    ''' Set by Make at the start of each run, or to Integer.MaxValue when PowerPoint's major version
    ''' is 14 or lower and the add-in object was found. Example: 3 template slides and the default
    ''' of 100 give 103, so slides 4 to 103 are read from each partition.
    ''' </summary>
    Public Property OutputPresentationPartitionSizeInSlidesWithInputSlides As Integer
        Get
            Return _OutputPresentationPartitionSizeInSlidesWithInputSlides
        End Get
        Set(ByVal value As Integer)
            _OutputPresentationPartitionSizeInSlidesWithInputSlides = value
        End Set
    End Property


    ''' <summary>
    ''' Reset to False at the start of every Make run.
    ''' </summary>
    Public Property RunThinkCellBackupApproach As Boolean


    Public Property LicenseValidation As LicenseValidation

    Dim _ThinkcellAddinObject As Object
    ''' <summary>
    ''' Holds the Object of the Excel COM add-in that Make finds. The help presentation and the
    ''' version-14 partition rule only apply while it is not Nothing.
    ''' </summary>
    Public Property ThinkcellAddinObject() As Object
        Get
            Return _ThinkcellAddinObject
        End Get
        Set(ByVal value As Object)
            _ThinkcellAddinObject = value
        End Set
    End Property

    Dim _Abort As Boolean
    ''' <summary>
    ''' Checked by Make before each variant, before merging partitions and before sorting. Once set,
    ''' remaining variants are skipped, the output is closed without saving, unmerged partition
    ''' files are deleted and statistics are cleared.
    ''' </summary>
    Public Property Abort As Boolean
        Get
            Return _Abort
        End Get
        Set(ByVal value As Boolean)
            _Abort = value
        End Set
    End Property

    Dim _ThinkcellPresentationTempFilePath As String
    ''' <summary>
    ''' Path of the empty helper presentation saved for the add-in; it is registered as a normal
    ''' temp file and deleted in Make's cleanup.
    ''' </summary>
    Public Property ThinkcellPresentationTempFilePath() As String
        Get
            Return _ThinkcellPresentationTempFilePath
        End Get
        Set(ByVal value As String)
            _ThinkcellPresentationTempFilePath = value
        End Set
    End Property

    Dim _TempFileNames As Dictionary(Of String, TempFileType)
    ''' <summary>
    ''' Keys are temp file paths. Make replaces the dictionary at the start of each run, and
    ''' Dictionary.Add throws if the same path is registered twice.
    ''' </summary>
    Public Property TempFileNames() As Dictionary(Of String, TempFileType)
        Get
            Return _TempFileNames
        End Get
        Set(ByVal value As Dictionary(Of String, TempFileType))
            _TempFileNames = value
        End Set
    End Property


    Dim _IsAtLeastOffice365or2019 As Boolean
    Public Property IsAtLeastOffice365or2019() As Boolean
        Get
            Return _IsAtLeastOffice365or2019
        End Get
        Set(ByVal value As Boolean)
            _IsAtLeastOffice365or2019 = value
        End Set
    End Property
#End Region


    Private _OutputSlideCounter As Integer
    Public Property OutputSlideCounter() As Integer
        Get
            Return _OutputSlideCounter
        End Get
        Set(ByVal value As Integer)
            _OutputSlideCounter = value
        End Set
    End Property

    Dim _ThinkcellHelpPresentation As Presentation
    ''' <summary>
    ''' Created without a window and emptied of slides during Make, then closed once all variants
    ''' are done.
    ''' </summary>
    Public Property ThinkcellHelpPresentation() As Presentation
        Get
            Return _ThinkcellHelpPresentation
        End Get
        Set(ByVal value As Presentation)
            _ThinkcellHelpPresentation = value
        End Set
    End Property

    Dim _OutputPresentation As Presentation
    ''' <summary>
    ''' Opened by PrepareOutputPresentation from a temp copy of the template; when the final SaveAs
    ''' fails, Save writes the result back into that temp copy.
    ''' </summary>
    Public Property OutputPresentation() As Presentation
        Get
            Return _OutputPresentation
        End Get
        Set(ByVal value As Presentation)
            _OutputPresentation = value
        End Set
    End Property

    ''' <summary>
    ''' A second copy of the same temp file, opened only when the template's
    ''' SLIDEFAB_DECOMPOSEOUTPUT tag is True. Each per-variant file is assembled in it and then
    ''' saved under its own name.
    ''' </summary>
    Public Property OutputPresentationDecomposition() As Presentation = Nothing

    Dim _OutputPartitiosPaths As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Partition files written by SaveOutputPresentationAsTempFile, in creation order; Make
    ''' reverses this list in place while merging.
    ''' </summary>
    Public Property OutputPartitiosPaths() As List(Of String)
        Get
            Return _OutputPartitiosPaths
        End Get
        Set(ByVal value As List(Of String))
            _OutputPartitiosPaths = value
        End Set
    End Property

    Dim _PivotPointRange As Excel.Range

    ''' <summary>
    ''' Both ranges are read from template tags by Make and by PreFlight before any variant is
    ''' processed.
    ''' </summary>
    Public Property PivotPointRange() As Excel.Range
        Get
            Return _PivotPointRange
        End Get
        Set(ByVal value As Excel.Range)
            _PivotPointRange = value
        End Set
    End Property

    Dim _VariantConditionRange As Excel.Range
    Public Property VariantConditionRange() As Excel.Range
        Get
            Return _VariantConditionRange
        End Get
        Set(ByVal value As Excel.Range)
            _VariantConditionRange = value
        End Set
    End Property

    ''' <summary>
    ''' Output slide count after the input slides are removed; it bounds the section and tag-cleanup
    ''' loops.
    ''' </summary>
    Private _NumCreatedOutputSlides As Int32

    Dim _Dispatcher As System.Windows.Threading.Dispatcher

    Public Property Dispatcher() As System.Windows.Threading.Dispatcher
        Get
            Return _Dispatcher
        End Get
        Set(ByVal value As System.Windows.Threading.Dispatcher)
            _Dispatcher = value
        End Set
    End Property

    ''' <summary>
    ''' Template of the current Make or PreFlight call; PrepareOutputPresentation reads
    ''' SLIDEFAB_DECOMPOSEOUTPUT from it.
    ''' </summary>
    Private m_InputPresentation As Presentation

    <STAThread>
    Public Sub Make(templatePresentation As Presentation, wb As Excel.Workbook, runCurrentItemOnly As Boolean, ByRef log As AltaVel.HSLogger, ByRef disp As System.Windows.Threading.Dispatcher, Optional outputSavePath As String = Nothing)
        Dim showDebugMessages As Boolean = False
        If showDebugMessages Then
            MsgBox("Registering OLE Filter")
        End If
        OleMessageFilter.Register()
        If showDebugMessages Then
            MsgBox("OLE Filter registered")
        End If
        Dispatcher = disp
        If templatePresentation Is Nothing Then
            Throw New ArgumentNullException("templatePresentation")
        End If
        log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Starting SlideFab 2 automation").Serialize(), Nothing))
        Statistics.Start(templatePresentation.Name)
        Dim pptApp As PowerPoint.Application = templatePresentation.Application
        Try
            Dim excelApp As Excel.Application
            Dim excelInteractive As Boolean
            Dim excelMode As ApplicationFunctions.ExcelProcessingMode
            Dim autoRecoverEnabled As Boolean
            Dim autoRecover As Excel.AutoRecover
            Dim pptPresentations As Presentations = Nothing
            ' The licence is reloaded on every run from the key read in the constructor.
            LoadLicense(m_LicenseKey)
            ' A fresh dictionary per run, so cleanup only sees temp files registered in this run.
            TempFileNames = New Dictionary(Of String, TempFileType)
            Statistics.RunningInLiteMode = True
            RunThinkCellBackupApproach = False
            ' i numbers the variants from 1 for log entries and also counts variants skipped as
            ' empty.
            Dim i As Integer = 1
            If showDebugMessages Then
                MsgBox("Trying to get think-cell addin")
            End If
            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Trying to get think-cell addin").Serialize(), Nothing))
            ' The add-in is looked up among Excel's COM add-ins, not PowerPoint's.
            Dim thinkcellAddin As COMAddIn = ApplicationFunctions.GetXLSComAddin(wb.Application, thinkcellAddinName, log)
            If Not IsNothing(thinkcellAddin) Then
                ThinkcellAddinObject = thinkcellAddin.Object
                If showDebugMessages Then
                    MsgBox("think-cell addin found")
                End If
            Else
                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("no think-cell addin found").Serialize(), Nothing))
                If showDebugMessages Then
                    MsgBox("no think-cell addin found")
                End If
            End If
            Dim shapeDict As New Dictionary(Of String, PowerPoint.Shape)
            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Setting Excel to automation mode").Serialize(), Nothing))
            excelApp = wb.Application
            ' The original interactive flag, processing mode and AutoRecover state are captured
            ' before being switched off; the outer Finally puts them back.
            excelInteractive = excelApp.Interactive
            excelApp.Interactive = False
            excelMode = New ApplicationFunctions.ExcelProcessingMode(excelApp)
            autoRecover = excelApp.AutoRecover
            autoRecoverEnabled = autoRecover.Enabled
            excelMode.Disable()
            autoRecover.Enabled = False
            ' -1 marks that the registry values were never read; the restore near the end of Make
            ' tests this before writing anything back.
            Dim lastAutoRecovery As Integer = -1
            Dim lastKeepUnsaved As Integer = -1
            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Creating temp folder").Serialize(), Nothing))
            ' The same temp folder receives partition files from SaveOutputPresentationAsTempFile
            ' and is deleted recursively when the run completes.
            Dim tempFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "SlideFab")
            If Not IO.Directory.Exists(tempFolder) Then
                IO.Directory.CreateDirectory(tempFolder)
            End If
            Try
                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Setting Powerpoint to automation mode").Serialize(), Nothing))
                Dim officeVersion As String = ApplicationFunctions.GetVersion(wb.Application, log)
                lastAutoRecovery = PowerpointFunctions.GetPowerpointRegistryOption(officeVersion, autoRecoveryName)
                lastKeepUnsaved = PowerpointFunctions.GetPowerpointRegistryOption(officeVersion, KeepUnsavedChangesName)
                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Setting Registry keys").Serialize(), Nothing))
                ' Both options are switched off for the run; the values read just before are what
                ' the end of Make restores, or the constructor after a crash.
                PowerpointFunctions.SetPowerpointRegistryOption(officeVersion, autoRecoveryName, 0)
                PowerpointFunctions.SetPowerpointRegistryOption(officeVersion, KeepUnsavedChangesName, 0)
                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Memorizing current settings").Serialize(), Nothing))
                ' The saved settings keep the original values (AutoRecover on 1, off -1) while the
                ' changed ones are in place, for the constructor's restore after a crash; they are
                ' set back to 0 after the restore.
                My.Settings.LastPowerpointAutosaveEnabled = If(lastAutoRecovery > 0, 1, -1)
                My.Settings.LastPPTKeepUnsavedChanges = lastKeepUnsaved
                My.Settings.Save()
                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Getting Powerpoint application object").Serialize(), Nothing))
                If pptApp Is Nothing Then
                    MsgBox("Powerpoint could not be initialized. Process aborted.")
                Else
                    log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Disabling other Powerpoint addins").Serialize(), Nothing))
                    If showDebugMessages Then
                        MsgBox("Disabling other Powerpoint addins")
                    End If
                    ' These add-ins stay enabled. The returned dictionaries hold the other
                    ' add-ins' previous states for RestorePPTComAddins and RestorePPTAddins.
                    Dim excludedAddins As New List(Of String) From {thinkcellAddinName, "IxritroSolutions.SlideFab2", "SlideFab2"}
                    Dim comAddinStates As New Dictionary(Of String, Boolean)
                    Dim addinStates As New Dictionary(Of String, Boolean)
                    comAddinStates = PowerpointFunctions.DisablePPTComAddins(pptApp, excludedAddins, log)
                    addinStates = PowerpointFunctions.DisablePPTAddins(pptApp, excludedAddins, log)
                    If showDebugMessages Then
                        MsgBox("Other Powerpoint addins disabled")
                    End If
                    pptPresentations = pptApp.Presentations
                    Dim helperPresentation As Presentation = Nothing
                    Dim tempSheet As Excel.Worksheet = Nothing
                    Dim tempWorkbook As Excel.Workbook = Nothing
                    Dim tempWorkbooks As Excel.Workbooks = Nothing
                    Dim tempWindows As Excel.Windows = Nothing
                    Dim tempWindow As Excel.Window = Nothing
                    Try
                        Try
                            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Preparing temporary Excel workbooks").Serialize(), Nothing))
                            ' A hidden scratch workbook supplies tempSheet to VariantMaker; the
                            ' Finally below closes it without saving.
                            tempWorkbooks = excelApp.Workbooks
                            tempWorkbook = tempWorkbooks.Add(System.Reflection.Missing.Value)
                            tempWindows = tempWorkbook.Windows
                            tempWindow = tempWindows(1)
                            tempWindow.Visible = False
                            tempSheet = CType(tempWorkbook.Worksheets(1), Excel.Worksheet)
                            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Getting variants").Serialize(), Nothing))
                            ' An empty variant list leads, like runCurrentItemOnly, to a single
                            ' pass with Var set to Nothing below.
                            Dim variants As List(Of Object) = RangeFunctions.GetValueList(wb, PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_VARIANTS"), "!", "<<", ">>")
                            If runCurrentItemOnly Then
                                Statistics.TargettedNumVariants = 1
                            Else
                                Statistics.TargettedNumVariants = variants.Count
                            End If
                            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Getting automation settings and ranges").Serialize(), Nothing))
                            Dim modelBaseAddress As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_MODELBASE")
                            PivotPointRange = RangeFunctions.GetRangeFromString(wb, modelBaseAddress)
                            Dim variantConditionAddress As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_VARIANTCONDITION")
                            VariantConditionRange = RangeFunctions.GetRangeFromString(wb, variantConditionAddress)
                            Dim decompositionFilenameRange As Excel.Range = Nothing
                            ' Tags hold booleans as text, so they are compared with True.ToString,
                            ' the string True; any other value, including an empty tag, counts as
                            ' off.
                            If True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_DECOMPOSEOUTPUT") Then
                                Dim decompositionFilenameAddress As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_DECOMPOSEOUTPUTFILENAME")
                                decompositionFilenameRange = RangeFunctions.GetRangeFromString(wb, decompositionFilenameAddress)
                            End If
                            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Memorizing slideIDs").Serialize(), Nothing))
                            Dim templateSlides As Slides = templatePresentation.Slides
                            ' Each template slide gets its SlideID as a tag before the copies are
                            ' saved below, so the saved copies carry the ID of their template
                            ' slide; ApplySlideDesignFromInputToOutputPresentation maps designs by
                            ' it.
                            For slideIndex As Integer = 1 To templateSlides.Count
                                Dim templateSlide As Slide = templateSlides(slideIndex)
                                PowerpointFunctions.WriteTag(templateSlide, "SLIDEFAB_SLIDEID", CStr(templateSlide.SlideID))
                                MarshalHelper.Release(templateSlide)
                            Next
                            OutputPresentationPartitionSizeInSlidesWithInputSlides = OutputPresentationPartitionSizeInSlides + templateSlides.Count
                            If PowerpointFunctions.GetPowerPointVersionMajor(pptApp) <= 14 AndAlso Not IsNothing(ThinkcellAddinObject) Then
                                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Detected Office 2010 and also think-cell. Disabling usage of temporary files during slide making. This might be slower but should be more robust").Serialize(), Nothing))
                                OutputPresentationPartitionSizeInSlidesWithInputSlides = Integer.MaxValue
                            End If
                            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Temporary saving input presentation").Serialize(), Nothing))
                            ' tempInputFile becomes the output presentation and
                            ' tempVariantInputFile is handed to VariantMaker. Both are deleted
                            ' only after a successful final save; otherwise tempInputFile is
                            ' reported as the result path.
                            Dim tempInputFile As String = IO.Path.GetTempFileName()
                            Dim tempVariantInputFile As String = IO.Path.GetTempFileName()
                            templatePresentation.SaveCopyAs(tempInputFile)
                            templatePresentation.SaveCopyAs(tempVariantInputFile)
                            ' Must stay before PrepareOutputPresentation, which reads the
                            ' decomposition tag from m_InputPresentation.
                            m_InputPresentation = templatePresentation
                            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Preparing output presentation").Serialize(), Nothing))
                            ' Assigns OutputPresentation and, when decomposition is on,
                            ' OutputPresentationDecomposition through its ByRef parameters, both
                            ' from tempInputFile.
                            PrepareOutputPresentation(pptApp, tempInputFile, OutputPresentation, OutputPresentationDecomposition)
                            Try
                                If Not IsNothing(ThinkcellAddinObject) Then
                                    log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Preparing think-cell help presentation").Serialize(), Nothing))
                                    ThinkcellPresentationTempFilePath = IO.Path.GetTempFileName()
                                    TempFileNames.Add(ThinkcellPresentationTempFilePath, TempFileType.normal)
                                    ' Added with msoFalse so no window is shown, then emptied of
                                    ' slides and saved to a temp path; failures here are only
                                    ' logged and the run continues.
                                    ThinkcellHelpPresentation = pptPresentations.Add(MsoTriState.msoFalse)
                                    PowerpointFunctions.RemoveAllSlides(ThinkcellHelpPresentation)
                                    ThinkcellHelpPresentation.SaveAs(ThinkcellPresentationTempFilePath)
                                End If
                            Catch comEx As COMException
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while making temp presentation for think-cell", comEx, "i", i).Serialize(), comEx))
                            Catch ex As Exception
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while making temp presentation for think-cell", ex, "i", i).Serialize(), ex))
                            End Try
                            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Starting automation").Serialize(), Nothing))
                            ' A single VariantMaker with Var set to Nothing handles both the
                            ' current-item mode and a template without a variant list.
                            If runCurrentItemOnly OrElse variants.Count = 0 Then
                                Try
                                    Try
                                        Dim varMaker As New VariantMaker
                                        varMaker.AM = Me
                                        varMaker.Var = Nothing
                                        ' The same shapeDict and tempSheet objects are passed for
                                        ' every variant and are cleared only after all variants
                                        ' are done.
                                        varMaker.Make(templatePresentation, tempVariantInputFile, OutputPresentation, decompositionFilenameRange, wb, shapeDict, tempSheet, helperPresentation, log)
                                    Catch comEx As COMException
                                        log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while making slides in AutomationMaker", comEx, "i", i).Serialize(), comEx))
                                    Catch ex As Exception
                                        log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while making slides in AutomationMaker", ex, "i", i).Serialize(), ex))
                                    End Try
                                Finally
                                    ' Thinkcell temp files registered during the variant are
                                    ' closed and deleted even when the variant threw.
                                    CloseAndDeleteUnusedPresentations(pptApp, TempFileType.thinkcell)
                                End Try
                            Else
                                For Each variantValue As Object In variants
                                    ' Nothing or an empty string is skipped with a warning, and i
                                    ' still advances.
                                    If variantValue Is Nothing OrElse String.IsNullOrEmpty(CStr(variantValue)) Then
                                        log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryBase("An empty candidate range was ignored", "i", i).Serialize(), Nothing))
                                    Else
                                        Try
                                            Try
                                                Dim varMaker As New VariantMaker With {.AM = Me, .Var = variantValue}
                                                ' After Abort the loop keeps iterating without
                                                ' making slides, so each remaining variant still
                                                ' triggers the cleanup in Finally.
                                                If Not Abort Then
                                                    varMaker.Make(templatePresentation, tempVariantInputFile, OutputPresentation, decompositionFilenameRange, wb, shapeDict, tempSheet, helperPresentation, log)
                                                End If
                                            Catch comEx As COMException
                                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while making slides in AutomationMaker", comEx, "i", i).Serialize(), comEx))
                                            Catch ex As Exception
                                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while making slides in AutomationMaker", ex, "i", i).Serialize(), ex))
                                            End Try
                                        Finally
                                            CloseAndDeleteUnusedPresentations(pptApp, TempFileType.thinkcell)
                                        End Try
                                    End If
                                    i += 1
                                Next
                            End If
                            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Ending automation").Serialize(), Nothing))
                            Dim outputSlides As Slides = Nothing
                            Try
                                outputSlides = OutputPresentation.Slides
                                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Collecting output parts").Serialize(), Nothing))
                                ' Partitions hold slides moved out of the live output during the
                                ' run, and they are merged back only when the run was not aborted.
                                If Not Abort AndAlso Not IsNothing(OutputPartitiosPaths) AndAlso OutputPartitiosPaths.Count > 0 Then
                                    ' Each partition is inserted at index 0, in front of
                                    ' everything, so reversing first keeps the original order.
                                    ' Example: partitions P1 and P2 are inserted as P2, then P1 in
                                    ' front of it, giving P1, P2 and then the slides still in the
                                    ' output.
                                    OutputPartitiosPaths.Reverse()
                                    For Each partitionPath As String In OutputPartitiosPaths
                                        log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Collecting slides from decomposition file", "Filename", partitionPath).Serialize(), Nothing))
                                        ' Starting at templateSlides.Count + 1 skips the blank
                                        ' input slides at the head of each partition copy;
                                        ' ClosePresentation is then called for the partition path.
                                        outputSlides.InsertFromFile(partitionPath, 0, templateSlides.Count + 1, OutputPresentationPartitionSizeInSlidesWithInputSlides)
                                        PowerpointFunctions.ClosePresentation(pptApp, partitionPath)
                                    Next
                                    ApplySlideDesignFromInputToOutputPresentation(templatePresentation, OutputPresentation)
                                End If
                                ' The blank tagged input slides are removed whether or not the run
                                ' was aborted, before the created slides are counted.
                                RemoveInputPresentationSlides(OutputPresentation)
                                _NumCreatedOutputSlides = outputSlides.Count
                            Catch comEx As COMException
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while collecting output parts", comEx, "i", i).Serialize(), comEx))
                            Catch ex As Exception
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while collecting output parts", ex, "i", i).Serialize(), ex))
                            End Try
                            Try
                                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Sorting slides").Serialize(), Nothing))
                                If Not Abort Then
                                    ' Custom sorting runs only when SLIDEFAB_CUSTOMSORTORDER is
                                    ' the string True, and never after Abort.
                                    If True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CUSTOMSORTORDER") Then
                                        Dim sortDirection As System.ComponentModel.ListSortDirection = System.ComponentModel.ListSortDirection.Ascending
                                        Try
                                            ' Any tag value that fails this conversion leaves
                                            ' Ascending in place.
                                            sortDirection = CType(PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CUSTOMSORTORDERDIRECTION"), System.ComponentModel.ListSortDirection)
                                        Catch ex As Exception
                                        End Try
                                        PowerpointFunctions.SortSlidesByTag(OutputPresentation, "SLIDEFAB_CUSTOMSORTORDERDIRECTIONCELLVALUE", sortDirection, 1, Integer.MaxValue)
                                        ' Only the explicit string False in
                                        ' SLIDEFAB_CUSTOMSORTGLOBALLY adds the second sort by
                                        ' SLIDEFAB_VARIANTVALUE; an empty tag does not.
                                        If False.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CUSTOMSORTGLOBALLY") Then
                                            PowerpointFunctions.SortSlidesByTag(OutputPresentation, "SLIDEFAB_VARIANTVALUE", sortDirection, 1, Integer.MaxValue)
                                        End If
                                    End If
                                End If
                            Catch comEx As COMException
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while sorting slides", comEx, "i", i).Serialize(), comEx))
                            Catch ex As Exception
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while sorting slides", ex, "i", i).Serialize(), ex))
                            End Try
                            Try
                                If True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CREATESECTIONS") Then
                                    ' Sections are made only when custom sorting is off or not
                                    ' global, the same condition that decomposition uses below.
                                    If True.ToString <> PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CUSTOMSORTORDER") OrElse False.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CUSTOMSORTGLOBALLY") Then
                                        Dim sections As SectionProperties = OutputPresentation.SectionProperties
                                        If _NumCreatedOutputSlides > 0 Then
                                            For slideIndex As Integer = 1 To _NumCreatedOutputSlides
                                                Dim sectionSlide As Slide = OutputPresentation.Slides(slideIndex)
                                                Dim currentVariant As String = PowerpointFunctions.ReadTag(sectionSlide, "SLIDEFAB_VARIANTVALUE")
                                                Dim previousVariant As String
                                                If slideIndex > 1 Then
                                                    sectionSlide = OutputPresentation.Slides(slideIndex - 1)
                                                    previousVariant = PowerpointFunctions.ReadTag(sectionSlide, "SLIDEFAB_VARIANTVALUE")
                                                Else
                                                    previousVariant = ""
                                                End If
                                                ' A section starts at each slide whose variant
                                                ' differs from the previous slide's and is not
                                                ' empty; slide 1 is compared with an empty string.
                                                ' Example: variants A, A, B give section A at slide
                                                ' 1 and section B at slide 3.
                                                If currentVariant <> previousVariant AndAlso currentVariant <> Nothing Then
                                                    sections.AddBeforeSlide(slideIndex, currentVariant)
                                                End If
                                            Next
                                        End If
                                        MarshalHelper.Release(sections)
                                    End If
                                End If
                            Catch comEx As COMException
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while creating sections", comEx, "i", i).Serialize(), comEx))
                            Catch ex As Exception
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while creating sections", ex, "i", i).Serialize(), ex))
                            End Try
                            ' Read from the output presentation before it is closed and reopened,
                            ' and before its SLIDEFAB_ tags are stripped.
                            Dim postProcessingRequired As Boolean = PowerpointFunctions.ReadTag(OutputPresentation, "SLIDEFABPP_REQUIRED") = True.ToString
                            Try
                                Dim decompositionPaths As New List(Of String)
                                If True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_DECOMPOSEOUTPUT") Then
                                    If True.ToString <> PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CUSTOMSORTORDER") OrElse False.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CUSTOMSORTGLOBALLY") Then
                                        log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Decomposing output into multiple files").Serialize(), Nothing))
                                        Dim currentVariant As String = Nothing
                                        Dim startIndex As Integer = 1
                                        Dim variantSlide As Slide = Nothing
                                        ' An empty output leaves currentVariant as Nothing, and
                                        ' the loop below does not run.
                                        If Not IsNothing(outputSlides) AndAlso outputSlides.Count >= 1 Then
                                            variantSlide = outputSlides(1)
                                            currentVariant = PowerpointFunctions.ReadTag(variantSlide, "SLIDEFAB_VARIANTVALUE")
                                        End If
                                        ' Each slide is compared with the next one, and the last
                                        ' slide always ends a run, so the final run is flushed.
                                        ' Example: variants A, A, B flush slides 1 to 2 at slide 2
                                        ' and slide 3 at slide 3.
                                        For slideIndex As Integer = 1 To outputSlides.Count
                                            Dim nextVariant As String
                                            If slideIndex < outputSlides.Count Then
                                                variantSlide = outputSlides(slideIndex + 1)
                                                nextVariant = PowerpointFunctions.ReadTag(variantSlide, "SLIDEFAB_VARIANTVALUE")
                                            Else
                                                nextVariant = Nothing
                                            End If
                                            If currentVariant <> nextVariant OrElse slideIndex = outputSlides.Count Then
                                                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Considering next variant", "variant", currentVariant).Serialize(), Nothing))
                                                Dim decompositionSlides As Slides = OutputPresentationDecomposition.Slides
                                                ' The decomposition presentation is emptied before
                                                ' each run, so LoadSlides appends only that run's
                                                ' slides.
                                                Do While decompositionSlides.Count > 0
                                                    decompositionSlides(1).Delete()
                                                Loop
                                                ' Copies output slides startIndex to slideIndex,
                                                ' which form one run of equal variant values.
                                                LoadSlides(OutputPresentation, OutputPresentationDecomposition, startIndex, slideIndex, log)
                                                If decompositionSlides.Count > 0 Then
                                                    variantSlide = decompositionSlides(1)
                                                    ' The tag on the run's first slide decides the file
                                                    ' name for the whole run.
                                                    Dim decompositionFilename As String = PowerpointFunctions.ReadTag(variantSlide, "SLIDEFAB_OUTPUTDECOMPOSITIONFILENAME")
                                                    Dim decompositionFolder As String = Nothing
                                                    Try
                                                        ' Relative names are rooted at the folder of the
                                                        ' template presentation.
                                                        If FileFunctions.IsPathRelative(decompositionFilename) Then
                                                            decompositionFilename = FileFunctions.GetRootedFilePath(FileFunctions.GetLocalPath(templatePresentation.Path), decompositionFilename)
                                                        End If
                                                        decompositionFolder = IO.Path.GetDirectoryName(decompositionFilename)
                                                        IO.Directory.CreateDirectory(decompositionFolder)
                                                        PowerpointFunctions.RemoveAllTagsStartingWith(OutputPresentationDecomposition, "SLIDEFAB_")
                                                        ' A path with a single leading backslash gets a
                                                        ' second one, turning \server\share\a.pptx into
                                                        ' \\server\share\a.pptx.
                                                        If decompositionFilename.StartsWith("\") AndAlso Not decompositionFilename.StartsWith("\\") Then
                                                            decompositionFilename = "\" & decompositionFilename
                                                        End If
                                                        OutputPresentationDecomposition.SaveAs(decompositionFilename)
                                                        If True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_ALSOSAVEPDF") Then
                                                            ' The extension is swapped only when the last
                                                            ' dot-separated part starts with ppt. Example:
                                                            ' C:\out\a.b.pptx becomes C:\out\a.b.pdf; dots in
                                                            ' folder or file names survive because the parts are
                                                            ' joined again with dots.
                                                            Dim nameParts() As String = decompositionFilename.Split("."c)
                                                            If nameParts.Length > 1 AndAlso nameParts(nameParts.Length - 1).StartsWith("ppt") Then
                                                                nameParts(nameParts.Length - 1) = "pdf"
                                                            End If
                                                            Dim pdfPath As String = String.Join(".", nameParts)
                                                            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Saving PDF copy", "path", pdfPath).Serialize(), Nothing))
                                                            ' The PDF is written with SaveCopyAs, so the
                                                            ' presentation stays tied to the name it was just
                                                            ' saved under.
                                                            OutputPresentationDecomposition.SaveCopyAs(pdfPath, PpSaveAsFileType.ppSaveAsPDF)
                                                        End If
                                                        ' The collected paths are reopened for
                                                        ' post-processing after all runs are saved.
                                                        decompositionPaths.Add(decompositionFilename)
                                                    Catch ex As Exception
                                                        log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error while decomposing slides", ex, "i", i, "j", slideIndex, "outputPresentationPath", decompositionFolder, "outputPresentationFilename", decompositionFilename).Serialize(), ex))
                                                        Try
                                                            ' On any error, the run is saved under a recovery
                                                            ' name built from the slide index and the current
                                                            ' tick count; the path recorded for post-processing
                                                            ' combines the template folder with that saved name.
                                                            OutputPresentationDecomposition.SaveAs("SlideFab Decomposition Recovery " & CStr(slideIndex) & "_" & CStr(DateTime.Now.Ticks) & ".pptx")
                                                            decompositionPaths.Add(FileFunctions.GetRootedFilePath(FileFunctions.GetLocalPath(templatePresentation.Path), OutputPresentationDecomposition.Name))
                                                        Catch recoveryEx As Exception
                                                            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error while trying to save with alternative decomposition filename", recoveryEx, "i", i, "j", slideIndex, "outputPresentationPath", decompositionFolder, "outputPresentationFilename", decompositionFilename).Serialize(), recoveryEx))
                                                        End Try
                                                    End Try
                                                End If
                                                MarshalHelper.Release(decompositionSlides)
                                                ' The next run starts at the slide after the one
                                                ' that ended this run.
                                                currentVariant = nextVariant
                                                startIndex = slideIndex + 1
                                            End If
                                        Next
                                    End If
                                End If
                                ' Closed here whether or not decomposition ran, because
                                ' PrepareOutputPresentation may have opened it.
                                If Not IsNothing(OutputPresentationDecomposition) Then
                                    OutputPresentationDecomposition.Close()
                                    MarshalHelper.Release(OutputPresentationDecomposition)
                                End If
                                ' Each saved per-variant file is opened again, post-processed,
                                ' saved and closed in turn.
                                If postProcessingRequired Then
                                    For Each decompositionPath As String In decompositionPaths
                                        OutputPresentationDecomposition = templatePresentation.Application.Presentations.Open(decompositionPath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                                        SM_Presentation.PostProcessPresentation(OutputPresentationDecomposition)
                                        OutputPresentationDecomposition.Save()
                                        OutputPresentationDecomposition.Close()
                                    Next
                                End If
                            Catch comEx As COMException
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while decomposing slides", comEx, "i", i).Serialize(), comEx))
                            Catch ex As Exception
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while decomposing slides", ex, "i", i).Serialize(), ex))
                            End Try
                            Try
                                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Cleaning Powerpoint tags").Serialize(), Nothing))
                                ' Tags with the SLIDEFAB_ prefix are stripped from the
                                ' presentation and from each created slide before the final save.
                                PowerpointFunctions.RemoveAllTagsStartingWith(OutputPresentation, "SLIDEFAB_")
                                For slideIndex As Integer = 1 To _NumCreatedOutputSlides
                                    Dim taggedSlide As Slide = outputSlides(slideIndex)
                                    PowerpointFunctions.RemoveAllTagsStartingWith(taggedSlide, "SLIDEFAB_")
                                Next
                            Catch comEx As COMException
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while removing tags from output presentation", comEx, "i", i).Serialize(), comEx))
                            Catch ex As Exception
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while removing tags from output presentation", ex, "i", i).Serialize(), ex))
                            End Try
                            MarshalHelper.Release(outputSlides)
                            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Finishing output presentation").Serialize(), Nothing))
                            Dim savedSuccessfully As Boolean = False
                            Try
                                ' Target names come from template tags; if both are empty and no
                                ' outputSavePath is given, the output is only saved in place.
                                Dim absoluteFilename As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_POWERPOINTFILENAMEABSOLUTE")
                                Dim relativeFilename As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_POWERPOINTFILENAMERELATIVE")
                                ' outputSavePath overrides both tag values, so the fallback chain
                                ' below starts from it.
                                If Not IsNothing(outputSavePath) Then
                                    absoluteFilename = outputSavePath
                                    relativeFilename = outputSavePath
                                End If
                                If absoluteFilename <> Nothing OrElse relativeFilename <> Nothing Then
                                    log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Saving output file").Serialize(), Nothing))
                                    Dim outputPath As String = absoluteFilename
                                    ' Fallback order: first the absolute name if its folder
                                    ' exists, then the relative name rooted at the template
                                    ' folder. If that folder is also missing, a name in the
                                    ' template folder is built from the template's base name, a
                                    ' yyyy.MM.dd-HH.mm stamp and its extension.
                                    If outputPath = Nothing OrElse Not IO.Directory.Exists(IO.Path.GetDirectoryName(outputPath)) Then
                                        outputPath = relativeFilename
                                        outputPath = FileFunctions.GetRootedFilePath(FileFunctions.GetLocalPath(templatePresentation.Path), outputPath)
                                        If Not IO.Directory.Exists(IO.Path.GetDirectoryName(outputPath)) Then
                                            outputPath = IO.Path.Combine(templatePresentation.Path, IO.Path.GetFileNameWithoutExtension(templatePresentation.Name) & DateTime.Now.ToString("yyyy.MM.dd-HH.mm") & IO.Path.GetExtension(templatePresentation.Name))
                                        End If
                                    End If
                                    Try
                                        OutputPresentation.SaveAs(outputPath)
                                        savedSuccessfully = True
                                        Statistics.ActualOutputPresentationPath = outputPath
                                    Catch ex As Exception
                                        ' If SaveAs fails, Save writes into tempInputFile, from
                                        ' which the output was opened, and savedSuccessfully stays
                                        ' False.
                                        savedSuccessfully = False
                                        OutputPresentation.Save()
                                    End Try
                                Else
                                    ' With no target name, the output is saved into tempInputFile
                                    ' and savedSuccessfully stays False, so the temp files are
                                    ' kept.
                                    OutputPresentation.Save()
                                End If
                                Dim outputApplication As PowerPoint.Application = OutputPresentation.Application
                                ' The full path is captured before Close so the file can be
                                ' reopened for post-processing.
                                Dim outputFullPath As String = IO.Path.Combine(OutputPresentation.Path, OutputPresentation.Name)
                                OutputPresentation.Close()
                                If postProcessingRequired Then
                                    ' The reopened presentation replaces OutputPresentation and is
                                    ' saved and closed again after its slides are processed.
                                    OutputPresentation = outputApplication.Presentations.Open(outputFullPath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                                    For Each outputSlide As Slide In OutputPresentation.Slides
                                        ' Only slides whose SLIDEFABPP_PPFORSHAPE tag is the
                                        ' string True are post-processed.
                                        Dim postProcessingTag As String = outputSlide.Tags("SLIDEFABPP_PPFORSHAPE")
                                        If postProcessingTag = True.ToString Then
                                            SM_Slide.PostProcessSlide(outputSlide)
                                        End If
                                    Next
                                    OutputPresentation.Save()
                                    OutputPresentation.Close()
                                End If
                            Catch comEx As COMException
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while saving slides", comEx, "i", i).Serialize(), comEx))
                            Catch ex As Exception
                                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Unspecified error while saving slides", ex, "i", i).Serialize(), ex))
                            End Try
                            ' On success the two temp copies are deleted and the callback receives
                            ' the final path; otherwise tempInputFile is reported as the result,
                            ' with ActualOutputPresentationOnlyTemp set.
                            If savedSuccessfully Then
                                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Saving successful. Deleting temp file").Serialize(), Nothing))
                                Try
                                    IO.File.Delete(tempInputFile)
                                Catch ex As Exception
                                End Try
                                Try
                                    IO.File.Delete(tempVariantInputFile)
                                Catch ex As Exception
                                End Try
                                If Not IsNothing(PresentationOpenCallback) Then PresentationOpenCallback.Invoke(Statistics.ActualOutputPresentationPath)
                            Else
                                Statistics.ActualOutputPresentationPath = tempInputFile
                                Statistics.ActualOutputPresentationOnlyTemp = True
                            End If
                        Catch comEx As COMException
                            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("General exception when creating slides", comEx, "i", i).Serialize(), comEx))
                        Catch ex As Exception
                            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("General exception when creating slides", ex, "i", i).Serialize(), ex))
                        End Try
                    Finally
                        ' The scratch workbook is closed without saving; the sheet is deleted
                        ' instead only when the workbook was never created.
                        If Not IsNothing(tempWorkbook) Then
                            Try
                                tempWorkbook.Close(False)
                            Catch ex As Exception
                            End Try
                            tempWorkbook = Nothing
                        ElseIf Not IsNothing(tempSheet) Then
                            Try
                                tempSheet.Delete()
                            Catch ex As Exception
                            End Try
                        End If
                        MarshalHelper.Release(tempWorkbook)
                        MarshalHelper.Release(tempSheet)
                        MarshalHelper.Release(tempWorkbooks)
                        MarshalHelper.Release(tempWindows)
                        MarshalHelper.Release(tempWindow)
                        ' On abort, the output presentation is closed without a save unless the
                        ' save above closed it already, and partition files that were never
                        ' merged are deleted.
                        If Abort Then
                            PowerpointFunctions.RestorePPTComAddins(pptApp, excludedAddins, comAddinStates, log)
                            PowerpointFunctions.RestorePPTAddins(pptApp, excludedAddins, addinStates, log)
                            If Not IsNothing(OutputPresentation) Then
                                Try
                                    OutputPresentation.Close()
                                Catch ex As Exception
                                End Try
                            End If
                            For Each partitionPath As String In OutputPartitiosPaths
                                If IO.File.Exists(partitionPath) Then
                                    Try
                                        IO.File.Delete(partitionPath)
                                    Catch ex As Exception
                                    End Try
                                End If
                            Next
                        End If
                        ' The help presentation's temp file is deleted here, because
                        ' CloseAndDeleteUnusedPresentations below handles only thinkcell entries
                        ' and leaves this normal entry alone.
                        If ThinkcellPresentationTempFilePath <> Nothing AndAlso IO.File.Exists(ThinkcellPresentationTempFilePath) Then
                            Try
                                IO.File.Delete(ThinkcellPresentationTempFilePath)
                            Catch ex As Exception
                                log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Cannot delete think-cell temp file", ex).Serialize(), ex))
                            End Try
                        End If
                        MarshalHelper.Release(OutputPresentation)
                    End Try
                    ' Reached after the inner Try, whose catches log any exception from the
                    ' generation stages.
                    shapeDict.Clear()
                    MarshalHelper.Release(shapeDict)
                    shapeDict = Nothing
                    If Not IsNothing(helperPresentation) Then
                        helperPresentation.Close()
                        helperPresentation = Nothing
                    End If
                    If Not IsNothing(ThinkcellHelpPresentation) Then
                        ThinkcellHelpPresentation.Close()
                        ThinkcellHelpPresentation = Nothing
                    End If
                    MarshalHelper.Release(thinkcellAddin)
                    MarshalHelper.Release(ThinkcellAddinObject)
                    If Not IsNothing(pptApp) Then
                        ' Add-in states are restored here as well as in the abort branch above.
                        PowerpointFunctions.RestorePPTComAddins(pptApp, excludedAddins, comAddinStates, log)
                        PowerpointFunctions.RestorePPTAddins(pptApp, excludedAddins, addinStates, log)
                    End If
                    ' Registry values are written back only when they were read. The saved
                    ' settings are then cleared to 0 so the constructor skips its restore on the
                    ' next start.
                    If lastAutoRecovery > -1 Then
                        PowerpointFunctions.SetPowerpointRegistryOption(officeVersion, autoRecoveryName, lastAutoRecovery)
                        PowerpointFunctions.SetPowerpointRegistryOption(officeVersion, KeepUnsavedChangesName, lastKeepUnsaved)
                        My.Settings.LastPowerpointAutosaveEnabled = 0
                        My.Settings.LastPPTKeepUnsavedChanges = 0
                        My.Settings.Save()
                    End If
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Finished making slides").Serialize(), Nothing))
                    ' The whole temp folder, including any partition files still in it, is deleted
                    ' recursively, and failures are ignored.
                    If IO.Directory.Exists(IO.Path.Combine(IO.Path.GetTempPath(), "SlideFab")) Then
                        Try
                            IO.Directory.Delete(IO.Path.Combine(IO.Path.GetTempPath(), "SlideFab"), True)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Catch comEx As COMException
                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("General exception when creating slides", comEx, "i", i).Serialize(), comEx))
            Catch ex As Exception
                log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("General exception when creating slides", ex, "i", i).Serialize(), ex))
            Finally
                ' Excel's interactive flag, processing mode and AutoRecover state are restored
                ' here after both normal and failed runs.
                excelApp.Interactive = excelInteractive
                excelMode.Restore()
                autoRecover.Enabled = autoRecoverEnabled
                MarshalHelper.Release(autoRecover)
                MarshalHelper.Release(templatePresentation)
                MarshalHelper.Release(excelApp)
                MarshalHelper.Release(pptPresentations)
                MarshalHelper.Release(OutputPresentation)
            End Try
        Finally
            ' Statistics are stopped on every run and cleared when the run was aborted.
            Statistics.CurrentStop(LoggingEventType.Information)
            If Abort Then
                Statistics.Clear()
            End If
            ' A final pass over thinkcell temp files registered in this run.
            CloseAndDeleteUnusedPresentations(pptApp, TempFileType.thinkcell)
            MarshalHelper.Release(pptApp)
        End Try
        OleMessageFilter.Revoke()
    End Sub

    ''' <summary>
    ''' Dry pass over the same variants as Make, without touching registry options, add-ins or temp
    ''' files. It reads the tagged ranges and returns one PF_Presentation for each variant where
    ''' VariantMaker.PreFlight returns a value. Unlike Make, it does not skip empty variant values.
    ''' </summary>
    Public Function PreFlight(templatePresentation As Presentation, wb As Excel.Workbook, runCurrentItemOnly As Boolean) As List(Of PF_Presentation)
        If templatePresentation Is Nothing Then
            Throw New ArgumentNullException("templatePresentation")
        End If
        Dim pptApp As PowerPoint.Application = templatePresentation.Application
        Dim result As New List(Of PF_Presentation)
        Dim excelApp As Excel.Application = wb.Application
        Dim excelInteractive As Boolean = excelApp.Interactive
        excelApp.Interactive = False
        ' Excel is made non-interactive for the pass and restored just before returning.
        Dim excelMode As New ApplicationFunctions.ExcelProcessingMode(excelApp)
        excelMode.Disable()
        If pptApp Is Nothing Then
            MsgBox("Powerpoint could not be initialized. Process aborted.")
        Else
            Dim variantsAddress As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_VARIANTS")
            Dim variants As List(Of Object) = RangeFunctions.GetValueList(wb, variantsAddress, "!", "<<", ">>")
            Dim modelBaseAddress As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_MODELBASE")
            PivotPointRange = RangeFunctions.GetRangeFromString(wb, modelBaseAddress)
            Dim variantConditionAddress As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_VARIANTCONDITION")
            VariantConditionRange = RangeFunctions.GetRangeFromString(wb, variantConditionAddress)
            Dim decompositionFilenameRange As Excel.Range = Nothing
            If True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_DECOMPOSEOUTPUT") Then
                Dim decompositionFilenameAddress As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_DECOMPOSEOUTPUTFILENAME")
                decompositionFilenameRange = RangeFunctions.GetRangeFromString(wb, decompositionFilenameAddress)
            End If
            Dim templateSlides As Slides = templatePresentation.Slides
            m_InputPresentation = templatePresentation
            If runCurrentItemOnly OrElse variants.Count = 0 Then
                Dim varMaker As New VariantMaker With {.AM = Me, .Var = Nothing}
                Dim pfPresentation As PF_Presentation = varMaker.PreFlight(templatePresentation, decompositionFilenameRange, wb)
                If Not IsNothing(pfPresentation) Then
                    ' Each result is stamped with the variant list address and, when a model base
                    ' range was found, with the name or address GetNameOrElseAddressForRange gives
                    ' for it.
                    pfPresentation.VarAddress = variantsAddress
                    If Not IsNothing(PivotPointRange) Then
                        pfPresentation.VarAddressA1 = RangeFunctions.GetNameOrElseAddressForRange(PivotPointRange, IsAtLeastOffice365or2019, True)
                    End If
                    result.Add(pfPresentation)
                End If
            Else
                For Each variantValue As Object In variants
                    Dim varMaker As New VariantMaker With {.AM = Me, .Var = variantValue}
                    Dim pfPresentation As PF_Presentation = varMaker.PreFlight(templatePresentation, decompositionFilenameRange, wb)
                    If Not IsNothing(pfPresentation) Then
                        pfPresentation.VarAddress = variantsAddress
                        If Not IsNothing(PivotPointRange) Then
                            pfPresentation.VarAddressA1 = RangeFunctions.GetNameOrElseAddressForRange(PivotPointRange, IsAtLeastOffice365or2019, True)
                        End If
                        result.Add(pfPresentation)
                    End If
                Next
            End If
        End If
        excelMode.Restore()
        excelApp.Interactive = excelInteractive
        OleMessageFilter.Revoke()
        Return result
    End Function

    ''' <summary>
    ''' Only entries whose TempFileType equals type are handled; with the default, normal entries
    ''' are left in place. Each file gets up to ten attempts at closing and deleting. While the file
    ''' still exists, the method sleeps 10, 20 and so on up to 100 ms after each attempt, at most
    ''' 550 ms per file.
    ''' </summary>
    Public Sub CloseAndDeleteUnusedPresentations(powerpointApplication As PowerPoint.Application, Optional type As TempFileType = TempFileType.thinkcell)
        Dim showDebugMessages As Boolean = False
        Dim removedFiles As New List(Of String)
        For Each tempFile As KeyValuePair(Of String, TempFileType) In TempFileNames
            If IsNothing(type) OrElse tempFile.Value = type Then
                Dim fileName As String = tempFile.Key
                Dim attempt As Integer = 1
                Do
                    Try
                        PowerpointFunctions.ClosePresentation(powerpointApplication, fileName)
                        Try
                            If IO.File.Exists(fileName) AndAlso FileFunctions.WriteAccess(fileName) Then
                                Try
                                    IO.File.Delete(fileName)
                                Catch ex As Exception
                                    If showDebugMessages Then
                                        MsgBox("File Delete: " & ex.Message)
                                    End If
                                End Try
                            End If
                            ' A path counts as removed once ClosePresentation returns and the
                            ' existence check does not throw, even if the delete inside failed;
                            ' the same path can be added on several attempts.
                            removedFiles.Add(fileName)
                        Catch comEx As COMException
                        Catch ex As Exception
                            If showDebugMessages Then
                                MsgBox("File Exists: " & ex.Message)
                            End If
                        End Try
                    Catch ex As Exception
                        If showDebugMessages Then
                            MsgBox("File Close Overall: " & ex.Message)
                        End If
                    End Try
                    If IO.File.Exists(fileName) Then
                        Threading.Thread.Sleep(attempt * 10)
                    End If
                    attempt += 1
                Loop While IO.File.Exists(fileName) And attempt <= 10
            End If
        Next
        ' Entries are removed only after the enumeration, because changing a Dictionary while
        ' enumerating it throws. A path listed twice does no harm, since Remove of a missing key
        ' returns False.
        For Each removedFile As String In removedFiles
            TempFileNames.Remove(removedFile)
        Next
    End Sub

    ''' <summary>
    ''' Opens the temp copy without a window as the working output, blanks the Excel file name tags
    ''' and turns each template slide into an empty slide tagged SLIDEFAB_INPUTSLIDE = 1. These
    ''' slides stay at the head of the output and of each partition copy until
    ''' RemoveInputPresentationSlides drops them.
    ''' </summary>
    Public Sub PrepareOutputPresentation(PPT As PowerPoint.Application, outputTargetFileName As String, ByRef outputPres As Presentation, ByRef outputPresDecomposition As Presentation)
        outputPres = PPT.Presentations.Open(outputTargetFileName, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
        Dim outputSlides As Slides = outputPres.Slides
        PowerpointFunctions.WriteTag(outputPres, "SLIDEFAB_EXCELFILENAMEABSOLUTE", "")
        PowerpointFunctions.WriteTag(outputPres, "SLIDEFAB_EXCELFILENAMERELATIVE", "")
        For slideIndex As Integer = 1 To outputSlides.Count
            Dim outputSlide As Slide = outputSlides(slideIndex)
            PowerpointFunctions.WriteTag(outputSlide, "SLIDEFAB_INPUTSLIDE", "1")
            Dim slideShapes As PowerPoint.Shapes = outputSlide.Shapes
            ' Shape 1 is deleted until none remain, since the collection shrinks after every
            ' delete.
            Do While slideShapes.Count > 0
                slideShapes(1).Delete()
            Loop
            MarshalHelper.Release(slideShapes)
            MarshalHelper.Release(outputSlide)
        Next
        ' m_InputPresentation must already point at the template. The decomposition presentation
        ' is a second copy of the same file on disk, which the edits above have not changed.
        If True.ToString = PowerpointFunctions.ReadTag(m_InputPresentation, "SLIDEFAB_DECOMPOSEOUTPUT") Then
            outputPresDecomposition = PPT.Presentations.Open(outputTargetFileName, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            PowerpointFunctions.WriteTag(outputPresDecomposition, "SLIDEFAB_EXCELFILENAMEABSOLUTE", "")
            PowerpointFunctions.WriteTag(outputPresDecomposition, "SLIDEFAB_EXCELFILENAMERELATIVE", "")
        End If
        If outputPres Is Nothing Then
            Err.Raise(44440001)
        End If
    End Sub

    ''' <summary>
    ''' Walks from the last slide down so that deletions do not shift slides still to be visited.
    ''' </summary>
    Public Sub RemoveInputPresentationSlides(ByRef outputPres As Presentation)
        Dim outputSlides As Slides = outputPres.Slides
        For slideIndex As Integer = outputSlides.Count To 1 Step -1
            Dim outputSlide As Slide = outputSlides(slideIndex)
            If PowerpointFunctions.ReadTag(outputSlide, "SLIDEFAB_INPUTSLIDE") = "1" Then
                outputSlide.Delete()
            End If
            MarshalHelper.Release(outputSlide)
        Next
    End Sub

    ''' <summary>
    ''' Stores the output so far in a new partition file, then deletes the generated slides before
    ''' currentSlideIndex from the live output and keeps the input slides. Example: with three input
    ''' slides and currentSlideIndex 8, slides 7 down to 4 are deleted, and slide 8 onwards moves up
    ''' to index 4.
    ''' </summary>
    Public Sub SaveOutputPresentationAsTempFile(currentSlideIndex As Integer)
        If Not IsNothing(OutputPresentation) Then
            Dim tempPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "SlideFab")
            If Not IO.Directory.Exists(tempPath) Then
                IO.Directory.CreateDirectory(tempPath)
            End If
            ' GetRandomFileName plus .pptx gives a fresh name in the shared temp folder; the path
            ' is registered both for cleanup and for merging in Make.
            tempPath = IO.Path.Combine(tempPath, IO.Path.GetRandomFileName()) & ".pptx"
            TempFileNames.Add(tempPath, TempFileType.normal)
            OutputPartitiosPaths.Add(tempPath)
            OutputPresentation.SaveCopyAs(tempPath)
            For slideIndex As Integer = currentSlideIndex - 1 To 1 Step -1
                Dim outputSlide As Slide = OutputPresentation.Slides(slideIndex)
                If PowerpointFunctions.ReadTag(outputSlide, "SLIDEFAB_INPUTSLIDE") <> "1" Then
                    outputSlide.Delete()
                End If
                MarshalHelper.Release(outputSlide)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns StartIndex to StopIndex inclusive as a Long array; for example, 3 and 5 give {3, 4,
    ''' 5}, and a StopIndex one below StartIndex gives an empty array.
    ''' </summary>
    Public Function GetSlideRange(StartIndex As Long, StopIndex As Long) As Object
        Dim slideIndices(CInt(StopIndex - StartIndex)) As Long
        For index As Long = 0 To StopIndex - StartIndex
            slideIndices(CInt(index)) = index + StartIndex
        Next
        Return slideIndices
    End Function

    ''' <summary>
    ''' Maps each input SlideID to its design index, then gives every output slide the output design
    ''' at the index for the template slide named in its SLIDEFAB_SLIDEID tag. It relies on the
    ''' output, opened from a copy of the input, listing designs in the same order. A slide without
    ''' the tag or with an unknown ID throws, and Make logs that under collecting output parts.
    ''' </summary>
    Public Sub ApplySlideDesignFromInputToOutputPresentation(inputPresentation As Presentation, outputPresentation As Presentation)
        Dim outputSlides As Slides = outputPresentation.Slides
        Dim inputSlides As Slides = inputPresentation.Slides
        Dim designIndexBySlideId As New Dictionary(Of Integer, Integer)
        For slideIndex As Integer = 1 To inputSlides.Count
            Dim inputSlide As Slide = inputSlides(slideIndex)
            Dim inputDesign As Design = inputSlide.Design
            designIndexBySlideId.Add(inputSlide.SlideID, inputDesign.Index)
            MarshalHelper.Release(inputSlide)
            MarshalHelper.Release(inputDesign)
        Next
        For slideIndex As Integer = 1 To outputSlides.Count
            Dim outputSlide As Slide = outputSlides(slideIndex)
            Dim originalSlideId As Integer = CInt(PowerpointFunctions.ReadTag(outputSlide, "SLIDEFAB_SLIDEID"))
            outputSlide.Design = outputPresentation.Designs(designIndexBySlideId(originalSlideId))
            MarshalHelper.Release(outputSlide)
        Next
        MarshalHelper.Release(outputSlides)
        MarshalHelper.Release(inputSlides)
    End Sub

    ''' <summary>
    ''' Appends slides startIndex to endIndex of inputPres to the end of outputPres through a saved
    ''' temp copy, then gives each copied slide the output design at its source slide's design
    ''' index. Failures while setting a design are logged per slide, and other exceptions end the
    ''' method without a log entry. The temp file is deleted in every case.
    ''' </summary>
    Private Sub LoadSlides(inputPres As Presentation, outputPres As Presentation, startIndex As Integer, endIndex As Integer, log As AltaVel.HSLogger)
        Dim outputSlides As Slides = outputPres.Slides
        Dim inputSlides As Slides = inputPres.Slides
        Dim tempFile As String = IO.Path.GetTempFileName()
        Try
            inputPres.SaveCopyAs(tempFile)
            ' Index outputSlides.Count inserts after the current last slide.
            outputSlides.InsertFromFile(tempFile, outputSlides.Count, startIndex, endIndex)
            For slideIndex As Integer = startIndex To endIndex
                Dim sourceSlide As Slide = inputSlides(slideIndex)
                Dim targetSlide As Slide = Nothing
                Dim sourceDesign As Design = Nothing
                Try
                    Try
                        ' Copied slides sit at the end, so source slide k maps to output index
                        ' Count minus endIndex plus k. Example: an empty output receiving slides 4
                        ' to 6 has a Count of 3, and slide 4 maps to 3 - 6 + 4 = 1.
                        targetSlide = outputSlides(outputSlides.Count - endIndex + slideIndex)
                        sourceDesign = sourceSlide.Design
                        targetSlide.Design = outputPres.Designs(sourceDesign.Index)
                    Catch comEx As COMException
                        log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error in VariantMaker while setting slide design. This might be resulting from a corrupt Powerpoint presentation design. Please check", comEx).Serialize(), comEx))
                    Catch ex As Exception
                        log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error in VariantMaker while setting slide design. This might be resulting from a corrupt Powerpoint presentation design. Please check", ex).Serialize(), ex))
                    End Try
                Finally
                    MarshalHelper.Release(sourceDesign)
                    MarshalHelper.Release(targetSlide)
                End Try
                MarshalHelper.Release(sourceSlide)
            Next
        Catch ex As Exception
        Finally
            If IO.File.Exists(tempFile) Then
                Try
                    IO.File.Delete(tempFile)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

End Class
