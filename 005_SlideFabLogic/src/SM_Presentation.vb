' Turns a PowerPoint template presentation into filled output driven by an Excel workbook. The
' constructor wraps each slide, from a start index onward, in an SM_Slide and loads
' presentation-level settings from tags. Make then fills those slides for the current variant,
' while PreFlight walks the same slides to build a PF_Presentation report without producing
' output. Both methods repeat a slide when its loop tags resolve to a total cell and an iterator
' cell: for each pass they write the pass number into the iterator, recalculate, and may refresh
' the workbook. VM must be assigned before either method runs, because both read its abort flag or
' Office-version state.
Imports System.ComponentModel
Imports System.Reflection
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports GarveVio
Imports System.Runtime.InteropServices

<Serializable()> Public Class SM_Presentation
#Region "Tags"
    ''' <summary>
    ''' Keys under which presentation-level settings are stored as tags. The constructor reads only
    ''' some of them, and the boolean ones are compared against the text of True.
    ''' </summary>
    Public Const TAG_Prefix As String = "SLIDEFAB_" '!! Adjust level accordingly (SM_Slide vs. SM_Shape)
    Public Const TAG_OpenExcelAutomatically As String = TAG_Prefix & "OPENEXCELSOURCEAUTOMATICALLY"
    Public Const TAG_DecomposeOutput As String = TAG_Prefix & "DECOMPOSEOUTPUT"
    Public Const TAG_DecomposeFilenameOutput As String = TAG_Prefix & "DECOMPOSEOUTPUTFILENAME"
    Public Const TAG_AlsoSavePDF As String = TAG_Prefix & "ALSOSAVEPDF"
    Public Const TAG_DisableRefresh As String = TAG_Prefix & "DISABLEREFRESH"
    Public Const TAG_CreateSections As String = TAG_Prefix & "CREATESECTIONS"
    Public Const TAG_ExcelFilePathSelectModeRelative As String = TAG_Prefix & "EXCELFILEPATHSELECTMODERELATIVE"
    Public Const TAG_ExcelFileNameAbsolute As String = TAG_Prefix & "EXCELFILENAMEABSOLUTE"
    Public Const TAG_ExcelFileNameRelative As String = TAG_Prefix & "EXCELFILENAMERELATIVE"
    Public Const TAG_PowerpointFilePathSelectModeRelative As String = TAG_Prefix & "POWERPOINTFILEPATHSELECTMODERELATIVE"
    Public Const TAG_PowerpointFileNameAbsolute As String = TAG_Prefix & "POWERPOINTFILENAMEABSOLUTE"
    Public Const TAG_PowerpointFileNameRelative As String = TAG_Prefix & "POWERPOINTFILENAMERELATIVE"
    Public Const TAG_ModelBase As String = TAG_Prefix & "MODELBASE"
    Public Const TAG_Variants As String = TAG_Prefix & "VARIANTS"
    Public Const TAG_VariantCondition As String = TAG_Prefix & "VARIANTCONDITION"
    Public Const TAG_ExcludeHiddenSlides As String = TAG_Prefix & "EXCLUDEHIDDENSLIDES"
    Public Const TAG_CustomSortOrder As String = TAG_Prefix & "CUSTOMSORTORDER"
    Public Const TAG_CustomSortGlobally As String = TAG_Prefix & "CUSTOMSORTGLOBALLY"
    Public Const TAG_CustomSortOrderDirection As String = TAG_Prefix & "CUSTOMSORTORDERDIRECTION"
    Public Const TAG_CustomSortOrderCell As String = TAG_Prefix & "CUSTOMSORTORDERDIRECTIONCELL"
    Public Const TAG_FilteringPivotField As String = TAG_Prefix & "FILTERINGPIVOTFIELD"
    Public Const TAG_CodeBeforeAssignment As String = TAG_Prefix & "CODEBEFOREASSIGNMENT"
    Public Const TAG_CodeAfterAssignment As String = TAG_Prefix & "CODEAFTERASSIGNMENT"
    Public Const TAG_PaneOpenStateInputOutput As String = TAG_Prefix & "PANEOPENSTATEINPUTOUTPUT"
    Public Const TAG_PaneOpenStatePreflight As String = TAG_Prefix & "PANEOPENSTATEPREFLIGHT"
    Public Const TAG_PaneOpenStateSlidesShapes As String = TAG_Prefix & "PANEOPENSTATEISLIDESSHAPES"
    Public Const TAG_PaneOpenStateAutomation As String = TAG_Prefix & "PANEOPENSTATEAUTOMATION"
    Public Const TAG_PaneOpenStateReferenceEditPicker As String = TAG_Prefix & "PANEOPENSTATEREFERENCEEDITPICKER"
    Public Const TAG_PaneOpenStateRangePicker As String = TAG_Prefix & "PANEOPENSTATERANGEPICKER"
    ''' <summary>
    ''' This separate prefix does not begin with SLIDEFAB_, so post-processing markers never match a
    ''' lookup on the settings prefix.
    ''' </summary>
    Public Const TAG_Prefix_PP As String = "SLIDEFABPP_" 'SlideFab Post Processing
    Public Const TAG_PostProcessingRequired As String = TAG_Prefix_PP & "REQUIRED"
#End Region
    Public Property PptSlides As PowerPoint.Slides
    Public Property PptPres As PowerPoint.Presentation
    ''' <summary>
    ''' Builds one SM_Slide per PowerPoint slide, passing itself as the parent, then loads settings
    ''' from the presentation's tags. The PowerPoint objects are kept in PptSlides and PptPres for
    ''' later refresh-tag lookups.
    ''' </summary>
    Public Sub New(ByRef p As PowerPoint.Presentation, Optional ByVal log As AltaVel.HSLogger = Nothing, Optional ByVal startSlide As Integer = 1)
        Slides = New List(Of SM_Slide)
        PptSlides = p.Slides
        PptPres = p
        ' When startSlide is larger than the slide count, the body never runs and Slides stays
        ' empty. With the default of 1 and five slides, five wrappers are built in slide order.
        For si As Integer = startSlide To PptSlides.Count
            Dim ps As PowerPoint.Slide = PptSlides.Item(si)
            Dim s As New SM_Slide(ps, Me, log)
            Slides.Add(s)
            ps = Nothing
        Next
        'Read tags
        OpenExcelAutomatically = (True.ToString = PowerpointFunctions.ReadTag(p, TAG_OpenExcelAutomatically))
        DecomposeOutputFile = (PowerpointFunctions.ReadTag(p, TAG_DecomposeOutput) = True.ToString)
        DecomposeOutputFilename = PowerpointFunctions.ReadTag(p, TAG_DecomposeFilenameOutput)
        AddSections = (PowerpointFunctions.ReadTag(p, TAG_CreateSections) = True.ToString)
        ' Only the absolute target path is loaded here. The relative-path tags and
        ' PathTemplateFile are not read by this constructor.
        PathTargetFile = PowerpointFunctions.ReadTag(p, TAG_PowerpointFileNameAbsolute)
        PivotPointAddress = PowerpointFunctions.ReadTag(p, TAG_ModelBase)
        VariantsAddress = PowerpointFunctions.ReadTag(p, TAG_Variants)
        ConditionAddress = PowerpointFunctions.ReadTag(p, TAG_VariantCondition)
        ExcludeHiddenSlides = (True.ToString = PowerpointFunctions.ReadTag(p, TAG_ExcludeHiddenSlides))
        CustomSortOrderCellAddress = PowerpointFunctions.ReadTag(p, TAG_CustomSortOrderCell)
        CustomSortOrder = (PowerpointFunctions.ReadTag(p, TAG_CustomSortOrder) = True.ToString)
    End Sub

    Public Property OpenExcelAutomatically As Boolean
    Public Property PathTemplateFile As String
    Public Property PathTargetFile As String
    Public Property PathTargetFileName As String
    Public Property PathTargetFileType As String
    Public Property Slides As List(Of SM_Slide)
    Public Property PivotPointAddress As String
    Public Property VariantsAddress As String
    Public Property CustomSortOrderCellAddress As String
    ''' <summary>
    ''' The Description attributes hold the display text for each member. The values start at 1.
    ''' </summary>
    Public Enum OutputSlideOrder
        <Description("Variants")> Variants = 1
        <Description("Templates")> Templates = 2
        <Description("Custom order")> Custom = 3 'Custom order based on order of data in Excel
    End Enum
    ''' <summary>
    ''' The constructor never sets this, so it stays at 0, which has no named member, until a caller
    ''' assigns it.
    ''' </summary>
    Public Property SlideOrder As OutputSlideOrder
    Public Property DecomposeOutputFile As Boolean
    Public Property DecomposeOutputFilename As String
    Public Property AddSections As Boolean
    Public Property DecomposeOutputFilePreOrSuffixAddress As String
    Public Property ConditionAddress As String
    Public Property ExcludeHiddenSlides As Boolean
    Public Property CustomSortOrder As Boolean
    Public Property VbaCodeBeforeVariant As String
    Public Property VbaCodeAfterVariant As String
    ''' <summary>
    ''' Make and PreFlight dereference VM.AM for the abort flag and the Office-version check.
    ''' Because the constructor does not set VM, it has to be set before either method is called.
    ''' </summary>
    Public VM As VariantMaker
    ''' <summary>
    ''' These slide-level tag names use a different casing and prefix from the TAG_ constants above,
    ''' so the two sets are separate keys.
    ''' </summary>
    Public Const SlideTagVariant As String = "SlideFab_Variant"
    Public Const SlideTagSubvariant As String = "SlideFab_Subvariant"
    Public Const SlideTagName As String = "SlideFab_SlideName"
    Public Const SlideTagSort As String = "SlideFab_SlideSort"
    ''' <summary>
    ''' Fills every wrapped slide for the current variant and counts those whose SM_Slide.Make
    ''' returned True. Errors are logged per loop pass, per slide and overall, so one failing slide
    ''' does not stop the rest. An abort at any checkpoint returns 0, discarding the count.
    ''' </summary>
    Public Function Make(ByRef wb As Excel.Workbook, ByRef var As Object, ByRef outputFileNameRange As Excel.Range, ByRef tableReferences As Dictionary(Of String, PowerPoint.Shape), ByRef helpWorksheet As Excel.Worksheet, ByRef helpPresentation As PowerPoint.Presentation, ByRef log As AltaVel.HSLogger) As Integer 'Returns the created number of slides
        ' Opens the presentation-level statistics entry. The outer Finally closes it at Warning
        ' level.
        Statistics.Add(Nothing, Statistics.StatItemLevel.Presentation)
        Dim cntr As Integer = 0
        log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Creating presentation for variant").Serialize))
        Try
            For Each slide As SM_Slide In Slides
                ' Abort is checked before each slide. Slides already made stay in the
                ' presentation, but the reported count becomes 0.
                If VM.AM.Abort Then
                    Return 0
                End If
                Statistics.Add(slide.Slide.Name, Statistics.StatItemLevel.Slide)
                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Considering slide", "Name", slide.Slide.Name).Serialize))
                Try
                    'SORTING
                    Dim sortOrder As Excel.Range = Nothing
                    ' Resolved separately for each slide. It stays Nothing when custom sorting is
                    ' off and is passed as-is to SM_Slide.Make.
                    If CustomSortOrder Then
                        sortOrder = RangeFunctions.GetRangeFromString(wb, CustomSortOrderCellAddress)
                    End If

                    'LOOPING
                    Dim loopTotalAddressA1 As String
                    Dim loopIteratorAddressA1 As String
                    ' A slide loops only when both tags name ranges that resolve in wb. If either
                    ' one fails, the Else branch builds the slide once.
                    loopTotalAddressA1 = PowerpointFunctions.ReadTag(slide.Slide, "SLIDEFAB_SLIDELOOPCOUNT")
                    loopIteratorAddressA1 = PowerpointFunctions.ReadTag(slide.Slide, "SLIDEFAB_SLIDELOOPITERATOR")
                    Dim rangeIterator As Excel.Range = RangeFunctions.GetRangeFromString(wb, loopIteratorAddressA1)
                    Dim rangeTotal As Excel.Range = RangeFunctions.GetRangeFromString(wb, loopTotalAddressA1)
                    If Not IsNothing(rangeIterator) AndAlso Not IsNothing(rangeTotal) Then
                        If Not rangeIterator Is Nothing AndAlso Not rangeTotal Is Nothing Then
                            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Entered slide looping", "Name", slide.Slide.Name).Serialize))
                            Dim targetNumbLoops As Integer = 0
                            Dim lpOT As Object = rangeTotal.Value(Missing.Value)
                            ' The total must be numeric and above zero. For example, a total cell
                            ' of 3 gives three passes. A total of 0, a negative number or text
                            ' sends the slide to the delete branch. CInt rounds a fractional
                            ' total, so 2.6 runs three passes.
                            If IsNumeric(lpOT) AndAlso lpOT > 0 Then
                                targetNumbLoops = CInt(lpOT)
                                ' Statistics are recorded only on this path. The Else branch of
                                ' this If does not record loop statistics.
                                Statistics.TargettedNumLoops = targetNumbLoops
                                Dim appPw As Excel.Application = rangeIterator.Application
                                Dim appEx As Excel.Application = wb.Application
                                For i As Integer = 1 To targetNumbLoops
                                    Statistics.Add(CStr(i), Statistics.StatItemLevel.Loop)
                                    Dim loopSlideDuplicate As SM_Slide = Nothing
                                    Try
                                        log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Starting loop", "i", i, "Name", slide.Slide.Name).Serialize))
                                        Try
                                            ' Writing the pass number into the iterator cell lets
                                            ' formulas keyed to it give different values on each
                                            ' copy.
                                            rangeIterator.Value(Missing.Value) = i 'Assign values to iterator
                                            Statistics.CurrentCalculationStart()
                                            appPw.Calculate() 'Trigger Calculation
                                            appPw.Calculate() 'Trigger Calculation
                                            'Only refresh Pivot/PQ-tables if there is such -> otherwise slides themselves wouldn't be affected and could be reused
                                            If (PivotTableFunctions.WbHasPivotTables(wb) Or (wb.Connections.Count > 0)) Then
                                                ' The refresh runs only when the tag reads exactly
                                                ' "False". Any other stored text skips RefreshAll
                                                ' and the extra recalculation.
                                                If False.ToString = PowerpointFunctions.ReadTag(PptPres, TAG_DisableRefresh) Then
                                                    wb.RefreshAll() 'Only refresh if refreshing is not deactivated in source file
                                                    appEx.Calculate() 'Trigger Calculation
                                                    appEx.Calculate() 'Trigger Calculation
                                                End If
                                            End If
                                            Statistics.CurrentCalculationStop()
                                        Catch ex As Runtime.InteropServices.COMException
                                            ' A failure while assigning or recalculating is only
                                            ' logged. The slide is still duplicated and made with
                                            ' whatever values the cells hold.
                                            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error assigning current loop value", ex, "Slide", slide.Slide, "i", i).Serialize, ex))
                                        Catch ex As Exception
                                            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error assigning current loop value", ex, "Slide", slide.Slide, "i", i).Serialize, ex))
                                        End Try
                                        ' The unfilled slide is copied before Make fills it, so
                                        ' the next pass has a fresh template. With 3 passes: pass
                                        ' 1 copies to D1 and fills the original, pass 2 copies D1
                                        ' to D2 and fills D1, and pass 3 makes no copy and fills
                                        ' D2. The result is three filled slides and no leftover
                                        ' template.
                                        If i < targetNumbLoops Then 'Duplicate the slide directly
                                            loopSlideDuplicate = slide.Duplicate(log)
                                        End If
                                        ' Only slides whose Make returns True add to the count.
                                        If slide.Make(wb, var, outputFileNameRange, tableReferences, helpWorksheet, helpPresentation, sortOrder, log) Then
                                            cntr += 1
                                        End If
                                        If VM.AM.Abort Then
                                            ' The iterator cell is reset and the ranges released
                                            ' below before the abort returns.
                                            Exit For
                                        End If
                                    Catch ex As Runtime.InteropServices.COMException
                                        log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error looping slides", ex, "Slide", slide.Slide, "i", i).Serialize, ex))
                                    Catch ex As Exception
                                        log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error looping slides", ex, "Slide", slide.Slide, "i", i).Serialize, ex))
                                    Finally
                                        ' Swapping in the copy inside Finally means the next pass
                                        ' still works on a fresh copy even if Make threw on this
                                        ' one.
                                        If Not IsNothing(loopSlideDuplicate) Then
                                            slide = loopSlideDuplicate
                                        End If
                                        ' Closes the loop-level statistics entry opened at the
                                        ' start of this pass.
                                        Statistics.CurrentStop(LoggingEventType.Information)
                                    End Try
                                Next
                                ' The application references taken before the loop are released
                                ' only after every pass has finished.
                                MarshalHelper.Release(Of Excel.Application)(appEx)
                                MarshalHelper.Release(Of Excel.Application)(appPw)
                            Else
                                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Slide looping could not be started as Slide Loop Total Number was not >=1. So slide will be removed").Serialize))
                                Statistics.TargettedNumLoops = 0
                                Statistics.CurrentMarkExcluded()
                                ' With no valid total, the template slide is deleted so no
                                ' unfilled template remains in the output.
                                slide.Slide.Delete()
                            End If
                        End If
                        'reset applied variables
                        rangeIterator.Value(Missing.Value) = "" 'Reset loop helper variables
                        MarshalHelper.Release(Of Excel.Range)(rangeIterator)
                        MarshalHelper.Release(Of Excel.Range)(rangeTotal)
                        rangeIterator = Nothing
                        rangeTotal = Nothing
                    Else
                        ' A non-looping slide is recorded in the statistics as a single pass
                        ' numbered 1, so the report has the same shape as for looping slides.
                        Statistics.TargettedNumLoops = 1
                        Statistics.Add(CStr(1), Statistics.StatItemLevel.Loop)
                        Try
                            If slide.Make(wb, var, outputFileNameRange, tableReferences, helpWorksheet, helpPresentation, sortOrder, log) Then
                                cntr += 1
                            End If
                        Catch ex As Runtime.InteropServices.COMException
                            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error creating slides", ex, "Slide", slide.Slide).Serialize, ex))
                        Catch ex As Exception
                            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error creating slides", ex, "Slide", slide.Slide).Serialize, ex))
                        Finally
                            Statistics.CurrentStop(LoggingEventType.Information)
                        End Try
                    End If
                    ' After looping, slide refers to the last copy, so only that wrapper's
                    ' PowerPoint reference is cleared here.
                    slide.Slide = Nothing
                    ' A second abort check catches an abort raised during this slide's passes and
                    ' stops before the next slide.
                    If VM.AM.Abort Then
                        Return 0
                    End If
                Catch ex As Runtime.InteropServices.COMException
                    ' Catching here, inside the For Each, lets the remaining slides still be
                    ' processed after one slide fails.
                    log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error creating slides", ex, "Slide", slide.Slide).Serialize, ex))
                Catch ex As Exception
                    log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error creating slides", ex, "Slide", slide.Slide).Serialize, ex))
                Finally
                    Statistics.CurrentStop(LoggingEventType.Information)
                End Try
            Next
        Catch ex As Runtime.InteropServices.COMException
            ' An error outside the per-slide handling ends the whole run. The count built so far
            ' is still returned below.
            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error making presentation", ex).Serialize, ex))
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error making presentation", ex).Serialize, ex))
        Finally
            Statistics.CurrentStop(LoggingEventType.Warning)
        End Try
        log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Presentation for current variant created", "Number of slides created", cntr).Serialize))
        Return cntr
    End Function


    ''' <summary>
    ''' Builds a check report by running the same loop and recalculation steps as Make, but it calls
    ''' SM_Slide.PreFlight instead of making slides. No slides are duplicated or deleted. Each
    ''' looping slide yields one PF_SlideLoop holding one PF_Slide per pass.
    ''' </summary>
    Public Function PreFlight(ByRef wb As Excel.Workbook, ByRef outputFileNameRange As Excel.Range) As PF_Presentation
        Dim retVal As New PF_Presentation(wb)
        For Each slide As SM_Slide In Slides
            Dim slideTransition As SlideShowTransition = slide.Slide.SlideShowTransition
            'First check if the excludeHiddenSlides flag should already exclude the slide
            If (Not CBool(True.ToString) = Me.ExcludeHiddenSlides) OrElse (slideTransition.Hidden <> MsoTriState.msoTrue) Then
                Dim sortOrder As Excel.Range = Nothing
                If CustomSortOrder Then
                    sortOrder = RangeFunctions.GetRangeFromString(wb, CustomSortOrderCellAddress)
                End If

                'LOOPING
                Dim loopTotalAddressA1 As String
                Dim loopIteratorAddressA1 As String
                loopTotalAddressA1 = PowerpointFunctions.ReadTag(slide.Slide, "SLIDEFAB_SLIDELOOPCOUNT")
                loopIteratorAddressA1 = PowerpointFunctions.ReadTag(slide.Slide, "SLIDEFAB_SLIDELOOPITERATOR")
                Dim rangeIterator As Excel.Range = RangeFunctions.GetRangeFromString(wb, loopIteratorAddressA1)
                Dim rangeTotal As Excel.Range = RangeFunctions.GetRangeFromString(wb, loopTotalAddressA1)
                If Not IsNothing(rangeIterator) AndAlso Not IsNothing(rangeTotal) Then
                    If Not rangeIterator Is Nothing AndAlso Not rangeTotal Is Nothing Then
                        Dim targetNumbLoops As Integer = 0
                        Dim lpOT As Object = rangeTotal.Value(Missing.Value)
                        ' LoopCount stores the total cell's value as text, even when it is not
                        ' numeric. The iterator is recorded by its name if it has one, otherwise
                        ' by its address.
                        Dim currentSlideLoop As New PF_SlideLoop(retVal, slide.Slide.SlideID) With {.LoopCount = CStr(lpOT), .LoopValueAddressA1 = RangeFunctions.GetNameOrElseAddressForRange(rangeIterator, VM.AM.IsAtLeastOffice365or2019, False)}
                        ' With an invalid total, no pass runs, but the loop record is still added
                        ' below with an empty PFSlides list. Unlike in Make, the slide is not
                        ' deleted.
                        If IsNumeric(lpOT) AndAlso lpOT > 0 Then
                            targetNumbLoops = CInt(lpOT)
                            Dim appPw As Excel.Application = rangeIterator.Application
                            Dim appEx As Excel.Application = wb.Application
                            For i As Integer = 1 To targetNumbLoops
                                ' The same assignment, recalculation and optional refresh as in
                                ' Make, so each check sees the values that the matching output
                                ' slide would get.
                                rangeIterator.Value(Missing.Value) = i 'Assign values to iterator
                                appPw.Calculate() 'Trigger Calculation
                                appPw.Calculate() 'Trigger Calculation
                                If (PivotTableFunctions.WbHasPivotTables(wb) Or (wb.Connections.Count > 0)) Then
                                    If False.ToString = PowerpointFunctions.ReadTag(PptPres, TAG_DisableRefresh) Then
                                        wb.RefreshAll() 'Only refresh if refreshing is not deactivated in source file
                                        appEx.Calculate() 'Trigger Calculation
                                        appEx.Calculate() 'Trigger Calculation
                                    End If
                                End If
                                ' The same SM_Slide is checked on every pass. Each PF_Slide is
                                ' tagged with its pass number, from 1 up to the total.
                                Dim currentSlide As PF_Slide = slide.PreFlight(wb, currentSlideLoop, sortOrder)
                                currentSlide.LoopValue = i
                                currentSlideLoop.PFSlides.Add(currentSlide)
                            Next
                            MarshalHelper.Release(Of Excel.Application)(appEx)
                            MarshalHelper.Release(Of Excel.Application)(appPw)
                        End If
                        retVal.PFSlideLoops.Add(currentSlideLoop)
                    End If
                    'reset applied variables
                    rangeIterator.Value(Missing.Value) = "" 'Reset loop helper variables
                    MarshalHelper.Release(Of Excel.Range)(rangeIterator)
                    MarshalHelper.Release(Of Excel.Range)(rangeTotal)
                    rangeIterator = Nothing
                    rangeTotal = Nothing
                Else
                    ' A non-looping slide is reported as a loop with count "1" that holds a single
                    ' PF_Slide with loop value 1.
                    Dim currentSlideLoop As New PF_SlideLoop(retVal, slide.Slide.SlideID) With {.LoopCount = CStr(1)}
                    Dim currentSlide As PF_Slide = slide.PreFlight(wb, currentSlideLoop, sortOrder)
                    currentSlide.LoopValue = 1
                    currentSlideLoop.PFSlides.Add(currentSlide)
                    retVal.PFSlideLoops.Add(currentSlideLoop)
                End If
            End If
        Next
        Return retVal
    End Function


    ''' <summary>
    ''' Runs on a finished presentation and needs no instance. It hands each slide marked for
    ''' post-processing to SM_Slide.PostProcessSlide.
    ''' </summary>
    Public Shared Sub PostProcessPresentation(pres As PowerPoint.Presentation)
        For Each ps As PowerPoint.Slide In pres.Slides
            ' Only slides whose tag text is exactly "True" are processed. All other slides are
            ' left unchanged.
            If (ps.Tags("SLIDEFABPP_PPFORSHAPE") = True.ToString) Then
                SM_Slide.PostProcessSlide(ps)
            End If
        Next
    End Sub
End Class
