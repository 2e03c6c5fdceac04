' Wraps one PowerPoint template slide together with its shapes and turns it into a finished output
' slide, using Excel workbook values read through tags stored on the slide. The constructor builds
' the shape list and handles image placeholders, retrying if a shape fails to wrap. PreFlight
' checks the condition and notes cells and the shapes without changing content. Make reads the
' same tags, then either deletes the slide or fills its shapes, notes, charts, design and preview
' image. Make releases its slide and shape list when it ends, so each instance can be made only
' once. The shared helpers inspect or post-process any slide given to them.
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports GarveVio
Imports GarveVio.AltaVel
Imports Microsoft.Office.Interop
Imports PptShape = Microsoft.Office.Interop.PowerPoint.Shape
Imports Microsoft.Office.Core

''' <summary>
''' Serializable and XML-friendly; the COM-backed Presentation and Slide properties are excluded
''' from XML serialization, while the shape list is kept.
''' </summary>
<Serializable()>
Public Class SM_Slide
#Region "Constants"

    ''' <summary>
    ''' Every slide-level tag name begins with this prefix, so all of them can be read and written
    ''' through PowerpointFunctions.ReadTag and WriteTag on the slide.
    ''' </summary>
    Public Const TAG_Prefix As String = "SLIDEFAB_"
    Public Const TAG_SlideLoopIterator As String = TAG_Prefix & "SLIDELOOPITERATOR"
    Public Const TAG_SlideLoopCount As String = TAG_Prefix & "SLIDELOOPCOUNT"
    Public Const TAG_SlideCondition As String = TAG_Prefix & "SLIDECONDITION"
    Public Const TAG_SlideNotes As String = TAG_Prefix & "SLIDENOTES"
    Public Const TAG_SectionName As String = TAG_Prefix & "SECTIONNAME"
    Public Const TAG_CustomSortOrderCellValue As String = TAG_Prefix & "CUSTOMSORTORDERDIRECTIONCELLVALUE"
    Public Const TAG_VariantValue As String = TAG_Prefix & "VARIANTVALUE"
    Public Const TAG_OutputDecompositionFilename As String = TAG_Prefix & "OUTPUTDECOMPOSITIONFILENAME"
    Public Const TAG_ID As String = TAG_Prefix & "SLIDEID"
    Public Const TAG_InputSlide As String = TAG_Prefix & "INPUTSLIDE"
    Public Const TAG_DesignIndex As String = TAG_Prefix & "DESIGNINDEX"

    ''' <summary>
    ''' Post-processing tags use their own prefix, which keeps them apart from the build tags;
    ''' PostProcessSlide reads the value-axis tags under this prefix by their literal names.
    ''' </summary>
    Public Const TAG_Prefix_PP As String = "SLIDEFABPP_"
    ''' <summary>
    ''' A shape is post-processed only when this tag holds the string produced by True.ToString,
    ''' which is "True".
    ''' </summary>
    Public Const TAG_PostProcessingForShape As String = TAG_Prefix_PP & "PPFORSHAPE"

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Wraps every shape on the slide in an SM_Shape, then calls ReplaceImagePlaceholders on each
    ''' wrapped shape. If any shape throws, the whole pass is repeated with a fresh list.
    ''' errorCounter counts failed shapes, not passes, so one pass with four failing shapes (counter
    ''' 4 &gt; 3) ends the retries at once. After that the list may be missing shapes.
    ''' </summary>
    Public Sub New(ByRef sl As PowerPoint.Slide, smpr As SM_Presentation, Optional log As HSLogger = Nothing)
        Slide = sl
        Presentation = smpr


        Dim errorCounter As Integer = 0
        Dim successInitializingSlide As Boolean

        Do

            successInitializingSlide = True
            ' The list is rebuilt on every pass, so shapes from a failed pass are not added twice.
            Shapes = New List(Of SM_Shape)
            Dim slideShapes As PowerPoint.Shapes = sl.Shapes

            'create list of shapes
            For i As Integer = 1 To slideShapes.Count

                Try
                    ' PowerPoint shape collections are 1-based, so i runs from 1 to Count; list
                    ' position i-1 matches slide shape i.
                    Dim shape As PowerPoint.Shape = slideShapes(i)
                    Dim smShape As New SM_Shape(shape, Me, log)
                    Me.Shapes.Add(smShape)

                Catch ex As Exception
                    successInitializingSlide = False
                    errorCounter += 1
                    If Not IsNothing(log) Then
                        log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Initializing SM_Slide object failed", ex)).Serialize, ex))
                    End If
                End Try

            Next i

            'Deal with image placeholders 
            For Each smShape As SM_Shape In Me.Shapes
                ' Runs only after the list for this pass is complete, and it runs again on each
                ' retry pass.
                smShape.ReplaceImagePlaceholders(log)
            Next

            MarshalHelper.Release(slideShapes)

        Loop Until successInitializingSlide Or errorCounter > 3
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Holds the workbook address of the condition cell, read from the slide tag each time Make or
    ''' PreFlight runs.
    ''' </summary>
    Overloads Property ConditionAddress As String

    ''' <summary>
    ''' Holds the workbook address of the notes cell; it is refreshed from the slide tag in the same
    ''' way as ConditionAddress.
    ''' </summary>
    Overloads Property NotesAddress As String

    <XmlIgnore()>
    Public Property Presentation As SM_Presentation

    <XmlIgnore()>
    Public Property Slide As PowerPoint.Slide

    Public Property Shapes As List(Of SM_Shape)

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds the output slide and returns True only if the slide was kept and completed. It
    ''' returns False in three cases: the condition excluded the slide (which is then deleted), an
    ''' abort was requested, or an exception occurred. In every case the Finally block releases the
    ''' ranges, the shape list and the slide, and sets them to Nothing.
    ''' </summary>
    Public Function Make(ByRef wb As Excel.Workbook, ByRef var As Object, ByRef outputFileNameRange As Excel.Range, ByRef tableReferences As Dictionary(Of String, PptShape), ByRef helpWorksheet As Excel.Worksheet, ByRef helpPresentation As PowerPoint.Presentation, customSortOrderCell As Excel.Range, log As HSLogger) As Boolean

        Dim rangeCondition As Excel.Range = Nothing
        Dim rangeNotes As Excel.Range = Nothing
        Dim createSlide As Boolean = False


        Try

            log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Started making slide", {"ConditionAddress", CStr(ConditionAddress), "NotesAddress", CStr(NotesAddress)})).Serialize))

            ' Both addresses are read from slide tags and resolved against the workbook; a missing
            ' or unresolvable address gives a Nothing range.
            ConditionAddress = PowerpointFunctions.ReadTag(Slide, TAG_SlideCondition)
            rangeCondition = RangeFunctions.GetRangeFromString(wb, ConditionAddress)

            NotesAddress = PowerpointFunctions.ReadTag(Slide, TAG_SlideNotes)
            rangeNotes = RangeFunctions.GetRangeFromString(wb, NotesAddress)

            'get and write the custom condition value set in the excel sort order
            If Not IsNothing(customSortOrderCell) Then
                ' The sort-order cell value is stored on the slide whether or not the slide is
                ' later kept.
                PowerpointFunctions.WriteTag(Slide, TAG_CustomSortOrderCellValue, customSortOrderCell.Value)
            End If

            ' Keeps the slide when there is no condition range, or when its value is Boolean True,
            ' the Double 1, or the string "1". For example, 1.0 or "1" keeps the slide, but "yes",
            ' 0, "TRUE" as text, or an empty cell (Value is Nothing) sends it to the Else branch,
            ' which deletes it.
            If IsNothing(rangeCondition) OrElse (Not IsNothing(rangeCondition.Value) AndAlso (rangeCondition.Value.Equals(True) OrElse (If(TypeOf rangeCondition.Value Is Double, DirectCast(rangeCondition.Value, Double), 0) = 1) OrElse (TryCast(rangeCondition.Value, String) = "1"))) Then


                createSlide = True

                ' Once the slide index passes the configured partition size, the output
                ' presentation is saved as a temp file, keyed by the current index, before this
                ' slide changes.
                If Slide.SlideIndex > Me.Presentation.VM.AM.OutputPresentationPartitionSizeInSlidesWithInputSlides Then
                    log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Saving temp presentation file for alter")).Serialize))
                    Presentation.VM.AM.SaveOutputPresentationAsTempFile(Slide.SlideIndex)
                End If

                PowerpointFunctions.WriteTag(Slide, TAG_VariantValue, var)

                If Not IsNothing(outputFileNameRange) Then
                    Dim s As String = outputFileNameRange.Value
                    ' A VB string compared with Nothing also matches "", so both an empty cell and
                    ' an empty string log a warning, and no file-name tag is written.
                    If s = Nothing Then
                        log.Log(New LogEntry(LoggingEventType.Warning, (New JSONLogEntryBase("Decomposition file name was empty")).Serialize))
                    Else
                        ' The check ignores case, so "Report" becomes "Report.pptx" while
                        ' "Deck.PPTX" is left unchanged.
                        If Not s.ToUpper.EndsWith(".PPTX") Then s &= ".pptx"

                        PowerpointFunctions.WriteTag(Slide, TAG_OutputDecompositionFilename, s)
                    End If

                End If


                If Not IsNothing(Shapes) AndAlso Shapes.Count > 0 Then


                    ' Shapes keep slide z-order because the constructor added them by index; only
                    ' shapes that report IsInScope are built.
                    Dim shapesInScope As List(Of SM_Shape) = (From s As SM_Shape In Shapes Where s.IsInScope).ToList


                    log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Starting to make shapes", {"numShapesInScope", shapesInScope.Count})).Serialize))

                    Dim NumShapesForSlideFab As Integer

                    ' Only a full-version license builds every in-scope shape; otherwise at most
                    ' the first two are built, so 5 in-scope shapes yield 2.
                    If Presentation.VM.AM.LicenseValidation.LicenseValidatedInternal.ResultType = AutomationMaker.AM_ValidationResultType.FullVersion Then
                        NumShapesForSlideFab = shapesInScope.Count
                    Else
                        NumShapesForSlideFab = Math.Min(shapesInScope.Count, 2)
                    End If

                    Statistics.TargettedNumShapesInScope = NumShapesForSlideFab

                    For shapeI As Integer = 1 To NumShapesForSlideFab
                        Dim shape As SM_Shape = shapesInScope.Item(shapeI - 1)
                        shape.Make(wb, tableReferences, helpWorksheet, helpPresentation, log)

                        'release
                        Dim ppshape As PptShape = shape.Shape
                        ' Each shape's COM reference is released right after it is made, and the
                        ' wrapper's reference is cleared so it cannot be used later.
                        MarshalHelper.Release(ppshape)
                        shape.Shape = ppshape
                        shape.Shape = Nothing

                        ' Abort is checked after each shape; returning here still runs the Finally
                        ' block, so the slide and the list are released.
                        If Presentation.VM.AM.Abort Then
                            Return False
                        End If
                    Next
                    log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Returning to slide creation after finishing shapes")).Serialize))


                End If

                'update notes
                Try
                    log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Writing into the notespage ")).Serialize))
                    ' Notes are written only for a single-cell range. The range's Text (its
                    ' displayed, formatted text) replaces the notes body.
                    If Not IsNothing(rangeNotes) AndAlso rangeNotes.Cells.Count = 1 Then
                        Dim shapeNotesBody As PptShape = Nothing
                        For i As Integer = 1 To Slide.NotesPage.Shapes.Placeholders.Count
                            Dim sh As PptShape = Slide.NotesPage.Shapes.Placeholders(i)

                            ' When several body placeholders exist, the last one found wins.
                            If sh.PlaceholderFormat.Type = PowerPoint.PpPlaceholderType.ppPlaceholderBody Then
                                shapeNotesBody = Slide.NotesPage.Shapes.Placeholders(i)
                            End If
                        Next

                        If shapeNotesBody Is Nothing Then
                            ' Passing -1 for position and size leaves the placement to
                            ' PowerPoint's defaults for the new body placeholder.
                            shapeNotesBody = Slide.NotesPage.Shapes.AddPlaceholder(PowerPoint.PpPlaceholderType.ppPlaceholderBody, -1, -1, -1, -1)
                        End If

                        shapeNotesBody.TextFrame2.TextRange.Text = rangeNotes.Text


                    End If
                Catch ex As COMException
                    log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Error writing into the notespage", ex)).Serialize, ex))
                Catch ex As Exception
                    log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Error writing into the notespage", ex)).Serialize, ex))
                End Try


                'handle think-cell charts

                If Presentation.VM.AM.ThinkcellPresentationTempFilePath <> Nothing AndAlso Not IsNothing(Presentation.VM.AM.ThinkcellAddinObject) AndAlso
                    ContainsThinkCellShapes(Slide) Then

                    Dim tempFolderPath As String = IO.Path.GetTempPath

                    Dim PowerpointApp As PowerPoint.Application = Slide.Application()
                    Dim thinkcellPres As PowerPoint.Presentation = Nothing
                    Dim thinkcellPresSlides As PowerPoint.Slides = Nothing
                    Dim slFromThinkcellHelpPres As PowerPoint.Slide = Nothing
                    ' GetTempFileName only supplies a unique name here; both working files live in
                    ' a SlideFab subfolder of the temp directory.
                    Dim thinkcellPresTempFilePath = IO.Path.Combine(tempFolderPath, "SlideFab", IO.Path.GetFileName(IO.Path.GetTempFileName()))
                    Dim tempOutputPresentationFilePath = IO.Path.Combine(tempFolderPath, "SlideFab", IO.Path.GetFileName(IO.Path.GetTempFileName()))

                    ' Temp paths are registered before use, so files that fail to delete stay
                    ' listed for later cleanup.
                    Presentation.VM.AM.TempFileNames.Add(thinkcellPresTempFilePath, AutomationMaker.TempFileType.thinkcell)

                    Try

                        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Retrieving think-cell help presentation slides")).Serialize))
                        thinkcellPresSlides = Presentation.VM.AM.ThinkcellHelpPresentation.Slides
                        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Copying current slide into think-cell help presentation")).Serialize))

                        Dim successPasting As Boolean

                        ' Copies the slide to the end of the help presentation through the
                        ' clipboard, retrying until the slide count shows the paste took effect
                        ' (the 200 is passed on to the helper).
                        successPasting = ClipBoardHelper.CopyPasteUntilSuccess(Sub() Slide.Copy(),
                                                     Sub() thinkcellPresSlides.Paste(-1),
                                                     Function() thinkcellPresSlides.Count,
                                                     log, 200)

                        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Copying current slide completed", {"Succes", successPasting})).Serialize))
                        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Num slides", {"num", Presentation.VM.AM.ThinkcellHelpPresentation.Slides.Count})).Serialize))
                        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Saving think-cell help presentation", {"Path", thinkcellPresTempFilePath})).Serialize))
                        ' The help presentation is saved as a copy to serve as the template file.
                        ' Its slides are then removed, so it is empty for the next slide.
                        Presentation.VM.AM.ThinkcellHelpPresentation.SaveCopyAs(thinkcellPresTempFilePath, PowerPoint.PpSaveAsFileType.ppSaveAsDefault, MsoTriState.msoTriStateMixed)
                        ClipBoardHelper.ClearClipboard(log, 100)
                        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Deleting think-cell help presentation temp slides")).Serialize))

                        PowerpointFunctions.RemoveAllSlides(Presentation.VM.AM.ThinkcellHelpPresentation)

                        ' The ID and index are captured before the slide is replaced, because the
                        ' old slide is later found again by ID and the new one by index.
                        Dim currentSlideID As Integer = Slide.SlideID
                        Dim currentSlideIndex As Integer = Slide.SlideIndex
                        Presentation.VM.AM.TempFileNames.Add(tempOutputPresentationFilePath, AutomationMaker.TempFileType.thinkcell)

                        Dim thinkcellWorkbook As Excel.Workbook = wb

                        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Updating think-cell charts")).Serialize))
                        ' The add-in is late-bound through reflection, calling
                        ' PresentationFromTemplate with the workbook, the template path and the
                        ' application. Its result is saved to the second temp path.
                        If Not Presentation.VM.AM.RunThinkCellBackupApproach Then
                            Try
                                PowerpointApp.Visible = MsoTriState.msoCTrue
                                Dim thinkcellPresFromTemplate As PowerPoint.Presentation = Presentation.VM.AM.ThinkcellAddinObject.GetType().InvokeMember("PresentationFromTemplate", Reflection.BindingFlags.InvokeMethod, Nothing, Presentation.VM.AM.ThinkcellAddinObject, {thinkcellWorkbook, thinkcellPresTempFilePath, PowerpointApp}, System.Threading.Thread.CurrentThread.CurrentCulture)
                                thinkcellPresFromTemplate.SaveAs(tempOutputPresentationFilePath, PowerPoint.PpSaveAsFileType.ppSaveAsDefault, MsoTriState.msoTriStateMixed)
                                thinkcellPresFromTemplate.Close()
                                MarshalHelper.Release(thinkcellPresFromTemplate)
                            Catch ex As COMException
                                log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Error handling think-cell slide", ex)).Serialize, ex))
                                ' After a failure the backup flag stays set on the shared object,
                                ' so this slide and all later ones use the dispatcher route.
                                Presentation.VM.AM.RunThinkCellBackupApproach = True
                            Catch ex As Exception
                                log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Error handling think-cell slide", ex)).Serialize, ex))

                                Presentation.VM.AM.RunThinkCellBackupApproach = True
                            End Try
                        End If

                        'run the think-cell chart update in the ui dispatcher
                        If Presentation.VM.AM.RunThinkCellBackupApproach Then
                            ' Dispatcher.Invoke runs the same call synchronously on the
                            ' dispatcher's thread, so the result file exists before the code below
                            ' reads it.
                            Presentation.VM.AM.Dispatcher.Invoke(New Action(Sub()
                                                                                Try
                                                                                    PowerpointApp.Visible = MsoTriState.msoCTrue
                                                                                    Dim thinkcellPresFromTemplate As PowerPoint.Presentation = Presentation.VM.AM.ThinkcellAddinObject.GetType().InvokeMember("PresentationFromTemplate", Reflection.BindingFlags.InvokeMethod, Nothing, Presentation.VM.AM.ThinkcellAddinObject, {thinkcellWorkbook, thinkcellPresTempFilePath, PowerpointApp}, System.Threading.Thread.CurrentThread.CurrentCulture)
                                                                                    thinkcellPresFromTemplate.SaveAs(tempOutputPresentationFilePath, PowerPoint.PpSaveAsFileType.ppSaveAsDefault, MsoTriState.msoTriStateMixed)
                                                                                    thinkcellPresFromTemplate.Close()
                                                                                    MarshalHelper.Release(thinkcellPresFromTemplate)
                                                                                Catch ex As COMException
                                                                                    log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Error handling think-cell slide", ex)).Serialize, ex))
                                                                                Catch ex As Exception
                                                                                    log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Error handling think-cell slide", ex)).Serialize, ex))
                                                                                End Try
                                                                            End Sub), New Object() {})
                        End If

                        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Loading slide with created think-cell chart from file")).Serialize))
                        ' Inserts slide 1 of the result file after currentSlideIndex, then deletes
                        ' the original by ID. If the slide was at index 4, the new one lands at 5
                        ' and shifts back to 4, which is why Slide is re-read at
                        ' currentSlideIndex.
                        Presentation.PptSlides.InsertFromFile(tempOutputPresentationFilePath, currentSlideIndex, 1, 1)
                        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("completed")).Serialize))

                        thinkcellPres = Nothing

                        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Removing old version of slide")).Serialize))
                        Presentation.PptSlides.FindBySlideID(currentSlideID).Delete()

                        Slide = Presentation.PptSlides(currentSlideIndex)


                    Catch ex As Exception
                        ' Any failure in the add-in path is logged and swallowed, so the slide
                        ' keeps its previous content and making continues.
                        log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Error handling think-cell slide", ex)).Serialize, ex))

                    Finally
                        Try
                            If Not IsNothing(thinkcellPres) Then
                                log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Closing think-cell help presentation")).Serialize))
                                thinkcellPres.Close()

                            End If
                        Catch ex As COMException
                        Catch ex As Exception
                        End Try

                        MarshalHelper.Release(slFromThinkcellHelpPres)
                        MarshalHelper.Release(thinkcellPresSlides)
                        MarshalHelper.Release(thinkcellPres)
                        MarshalHelper.Release(PowerpointApp)

                        ' Forcing collection and waiting for finalizers lets the released COM
                        ' wrappers finish before the temp files are deleted.
                        GC.Collect()
                        GC.WaitForPendingFinalizers()

                        Try

                            ' A temp path is removed from the registry only after its file is
                            ' actually deleted.
                            IO.File.Delete(tempOutputPresentationFilePath)
                            Presentation.VM.AM.TempFileNames.Remove(tempOutputPresentationFilePath)
                        Catch ex As Exception
                            'do nothing : file will remain
                        End Try

                        Try
                            IO.File.Delete(thinkcellPresTempFilePath)
                            Presentation.VM.AM.TempFileNames.Remove(thinkcellPresTempFilePath)
                        Catch ex As Exception
                            'do nothing : file will remain
                        End Try

                    End Try

                End If


                ' A tag that is empty or not an integer only logs a warning and leaves the slide
                ' design unchanged. A valid number selects that item from the presentation's
                ' Designs.
                Dim designIndexString As String = PowerpointFunctions.ReadTag(Slide, TAG_DesignIndex)
                Dim designIndex As Integer
                If Int32.TryParse(designIndexString, designIndex) Then
                    log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Apply slide design", {"DesignIndex", designIndexString})).Serialize))
                    Slide.Design = Presentation.PptPres.Designs.Item(designIndex)
                Else
                    log.Log(New LogEntry(LoggingEventType.Warning, (New JSONLogEntryBase("Slide design cannot be applied due to false designIndex value", {"DesignIndex", designIndexString})).Serialize))
                End If

                'reset shape list
                Shapes = New List(Of SM_Shape)

                'now that the slide is made, restore the placeholders that were temporarily made permanent
                Dim slShapes As PowerPoint.Shapes = Slide.Shapes
                ' Walks backward because deleting a shape shifts the indices of later shapes. A
                ' placeholder added here goes to the end, past the current index, so it is not
                ' visited again.
                For shIdx As Integer = slShapes.Count To 1 Step -1

                    'Obtain the shape on the slide
                    Try
                        Dim shape As PowerPoint.Shape = slShapes.Item(shIdx)

                        Dim originalPlaceholderTypeString As String = PowerpointFunctions.ReadTag(shape, "SLIDEFAB_ORIGINALPLACEHOLDERTYPE")
                        If originalPlaceholderTypeString <> Nothing Then
                            ' A non-numeric tag value throws here and is logged by the general
                            ' catch, so the loop moves on to the next shape.
                            Dim originalPlaceholderType As Integer = CInt(originalPlaceholderTypeString)

                            If originalPlaceholderType = PowerPoint.PpPlaceholderType.ppPlaceholderBitmap Or originalPlaceholderType = PowerPoint.PpPlaceholderType.ppPlaceholderPicture Or originalPlaceholderType = PowerPoint.PpPlaceholderType.ppPlaceholderObject Then
                                slShapes.AddPlaceholder(originalPlaceholderType, shape.Left, shape.Top, shape.Width, shape.Height)
                                shape.Delete()

                            End If
                        End If
                    Catch ex1 As COMException
                        log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Error restoring the placeholder which was temporarily made permanent", ex1)).Serialize, ex1))
                    Catch ex2 As Exception
                        log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Error restoring the placeholder which was temporarily made permanent", ex2)).Serialize, ex2))
                    End Try


                Next

                MarshalHelper.Release(slShapes)

                'get slide preview image from created slide
                Dim imageSuccess As Boolean = True
                ' Tries up to 50 times, sleeping 50 ms after each failure, about 2.5 seconds at
                ' most. If every try fails, the slide is still treated as created.
                For i As Integer = 1 To 50

                    Try
                        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Retrieving slide preview image")).Serialize))

                        Statistics.CurrentAddImage(PowerpointFunctions.GetSlideAsImage(Slide))

                        imageSuccess = True
                    Catch ex As Exception
                        log.Log(New LogEntry(LoggingEventType.Warning, (New JSONLogEntryBase("Error retrieving image from file", {"Try number", i})).Serialize))
                        imageSuccess = False
                        Threading.Thread.Sleep(50)
                    End Try
                    If imageSuccess Then Exit For
                Next

            Else
                ' An excluded slide is counted in the statistics and removed from the
                ' presentation, and Make then returns False.
                Statistics.CurrentMarkExcluded()
                Slide.Delete()
            End If

        Catch ex As COMException
            log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Error making Slide", ex)).Serialize, ex))
            ' A Return inside Try still runs the Finally block before the method exits.
            Return False
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Error, (New JSONLogEntryException("Error making Slide", ex)).Serialize, ex))
            Return False
        Finally

            MarshalHelper.Release(rangeCondition)
            rangeCondition = Nothing

            MarshalHelper.Release(rangeNotes)
            rangeNotes = Nothing

            ' The list is released and cleared together with the slide, so this object no longer
            ' refers to any COM shapes.
            MarshalHelper.Release(Me.Shapes)
            Me.Shapes = Nothing

            MarshalHelper.Release(Me.Slide)
            Me.Slide = Nothing
        End Try


        ' This point is reached only on the kept and excluded paths; the error and abort paths
        ' have already returned False.
        log.Log(New LogEntry(LoggingEventType.Info, (New JSONLogEntryBase("Completed slide making", {"Slide created", createSlide})).Serialize))


        Return createSlide

    End Function

    ''' <summary>
    ''' Performs any checks in advance without creating a slide.
    ''' </summary>
    Public Function PreFlight(ByRef wb As Excel.Workbook, PFSlideLoop As PF_SlideLoop, customSortOrderCell As Excel.Range) As PF_Slide
        Dim rangeCondition As Excel.Range = Nothing
        Dim rangeNotes As Excel.Range = Nothing

        ConditionAddress = PowerpointFunctions.ReadTag(Slide, TAG_SlideCondition)
        rangeCondition = RangeFunctions.GetRangeFromString(wb, ConditionAddress)

        NotesAddress = PowerpointFunctions.ReadTag(Slide, TAG_SlideNotes)
        rangeNotes = RangeFunctions.GetRangeFromString(wb, NotesAddress)


        Dim PFSlide As New PF_Slide(PFSlideLoop)

        ' Values are recorded only for a single-cell range; larger ranges leave these fields at
        ' their defaults.
        If Not IsNothing(rangeCondition) AndAlso rangeCondition.Cells.Count = 1 Then
            PFSlide.ConditionRangeValue = rangeCondition.Value
            ' Excel interop returns error cells through Value2 as Int32 codes, so an Int32 marks
            ' an error value.
            PFSlide.ConditionRangeError = TypeOf rangeCondition.Value2 Is Int32
            PFSlide.ConditionRangeAddress = RangeFunctions.CreateAddressStringFromRange(rangeCondition, Me.Presentation.VM.AM.IsAtLeastOffice365or2019, False)
            PFSlide.ConditionRangeHasFormula = rangeCondition.HasFormula
            ' A cell counts as empty only if it has no value and no formula, so a formula that
            ' returns nothing is not empty.
            PFSlide.ConditionRangeIsEmpty = (rangeCondition.Value2 = Nothing And Not rangeCondition.HasFormula)
        End If

        If Not IsNothing(rangeNotes) AndAlso rangeNotes.Cells.Count = 1 Then
            PFSlide.NotesRangeValue = rangeNotes.Value
            PFSlide.NotesRangeError = TypeOf rangeNotes.Value2 Is Int32
        End If

        'get and write the custom condition value set in the excel sort order
        If Not IsNothing(customSortOrderCell) Then
            PowerpointFunctions.WriteTag(Slide, TAG_CustomSortOrderCellValue, customSortOrderCell.Value)
        End If


        'go to the shapes only if slides are not purely informal
        If IsNothing(rangeCondition) OrElse (Not IsNothing(rangeCondition.Value) AndAlso (rangeCondition.Value.Equals(True) OrElse (If(TypeOf rangeCondition.Value Is Double, DirectCast(rangeCondition.Value, Double), 0) = 1) OrElse (TryCast(rangeCondition.Value, String) = "1"))) Then

            If Not IsNothing(Shapes) AndAlso Shapes.Count > 0 Then
                Dim shapesInScope As List(Of SM_Shape) = (From s As SM_Shape In Shapes Where s.IsInScope).ToList
                For shapeI As Integer = 1 To shapesInScope.Count
                    Dim shape As SM_Shape = shapesInScope.Item(shapeI - 1)

                    PFSlide.PFShapes.Add(shape.PreFlight(wb, PFSlide))

                Next
            End If

        End If

        Return PFSlide

    End Function


    ''' <summary>
    ''' Generates a copy of the current slide
    ''' </summary>
    Public Function Duplicate(log As HSLogger) As SM_Slide
        ' Slide.Duplicate returns a slide range; its first item is the new slide.
        Dim sl As PowerPoint.Slide = Me.Slide.Duplicate().Item(1)

        Return New SM_Slide(sl, Me.Presentation, log)
    End Function

    ''' <summary>
    ''' Stops at the first add-in chart shape found and releases every shape it inspects along the
    ''' way.
    ''' </summary>
    Public Shared Function ContainsThinkCellShapes(ByRef sl As PowerPoint.Slide) As Boolean
        Dim contains As Boolean = False

        Dim slideShapes As PowerPoint.Shapes = sl.Shapes
        For i As Integer = 1 To slideShapes.Count
            Dim sh As PowerPoint.Shape = slideShapes.Item(i)
            If SM_Shape.IsThinkcellShape(sh) Then
                MarshalHelper.Release(sh)
                contains = True
                Exit For
            End If

            MarshalHelper.Release(sh)
        Next

        MarshalHelper.Release(slideShapes)

        Return contains
    End Function

    ''' <summary>
    ''' For shapes tagged for post-processing that contain a chart, sets the primary value axis
    ''' maximum and minimum from numeric tags. Each bound is applied independently, so a tag of
    ''' "100" sets only that bound to 100.
    ''' </summary>
    Public Shared Sub PostProcessSlide(sl As PowerPoint.Slide)
        For Each sh As PowerPoint.Shape In sl.Shapes
            If sh.Tags(TAG_PostProcessingForShape) = True.ToString Then

                'get tags for chart value axis min/max
                If sh.Tags("SLIDEFABPP_VALUEMAXSCALE") <> Nothing AndAlso IsNumeric(sh.Tags("SLIDEFABPP_VALUEMAXSCALE")) Then
                    If sh.HasChart Then
                        ' The slide is selected before each axis change.
                        sl.Select()
                        sh.Chart.Axes(PowerPoint.XlAxisType.xlValue, PowerPoint.XlAxisGroup.xlPrimary).maximumScale = CDbl(sh.Tags("SLIDEFABPP_VALUEMAXSCALE"))
                    End If

                End If

                If sh.Tags("SLIDEFABPP_VALUEMINSCALE") <> Nothing AndAlso IsNumeric(sh.Tags("SLIDEFABPP_VALUEMINSCALE")) Then
                    If sh.HasChart Then
                        sl.Select()
                        sh.Chart.Axes(PowerPoint.XlAxisType.xlValue, PowerPoint.XlAxisGroup.xlPrimary).MinimumScale = CDbl(sh.Tags("SLIDEFABPP_VALUEMINSCALE"))
                    End If
                End If

            End If
        Next
    End Sub

#End Region

End Class
