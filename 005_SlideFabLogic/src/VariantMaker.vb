' Computes one variant of a PowerPoint report from an Excel workbook and copies the template
' slides that belong to it into an output presentation. Make runs optional macro lines stored in
' template tags, writes Var into AM.PivotPointRange, optionally filters pivot tables through
' SetPivotFilters, then recalculates and refreshes. If the variant condition holds, it inserts the
' template slides from a saved copy file and hands them to SM_Presentation.Make. PreFlight repeats
' the macro, assignment and recalculation steps without filtering or logging, and returns a
' PF_Presentation built from the template itself. AM and Var must be set before either method is
' called.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.PowerPoint.Constants
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports GarveVio
Imports GarveVio.AltaVel
Imports Newtonsoft

''' <summary>
''' Holds the settings object and the current input value shared by Make and PreFlight; an
''' SM_Presentation gets this instance through its VM property.
''' </summary>
Public Class VariantMaker
    ''' <summary>
    ''' Backing field for AM; Make and PreFlight read PivotPointRange, VariantConditionRange, Abort
    ''' and OutputPartitiosPaths from it without null checks, so it must be set first.
    ''' </summary>
    Private _AM As AutomationMaker
    ''' <summary>
    ''' Typed Object so any value can be written to a cell; Make passes it to the String parameter
    ''' of SetPivotFilters, which converts it implicitly.
    ''' </summary>
    Private _Var As Object
    Property AM As AutomationMaker
        Get
            Return _AM
        End Get
        Set(value As AutomationMaker)
            _AM = value
        End Set
    End Property
    Property Var As Object
        Get
            Return _Var
        End Get
        Set(value As Object)
            _Var = value
        End Set
    End Property

    ''' <summary>
    ''' Processes one variant: runs the before-macros, assigns Var, filters and recalculates, runs
    ''' the after-macros, then either copies the template slides and runs the slide maker, or marks
    ''' the variant as excluded. All exceptions are logged here, not rethrown, so the method always
    ''' returns normally.
    ''' </summary>
    Public Sub Make(ByRef templatePresentation As Presentation, templatePresentationCopyTempFilePath As String, ByRef outputPresentation As Presentation, outputFileNameRange As Microsoft.Office.Interop.Excel.Range, ByRef wb As Microsoft.Office.Interop.Excel.Workbook, ByRef tableReferences As Dictionary(Of String, PowerPoint.Shape), ByRef wsTemp As Microsoft.Office.Interop.Excel.Worksheet, ByRef helpPresentation As PowerPoint.Presentation, ByRef log As HSLogger)
        ' CStr(Nothing) yields an empty string, so a Nothing variant is still registered; the
        ' matching CurrentStop is in the Finally block.
        Statistics.Add(CStr(Var), Statistics.StatItemLevel.Variant)

        ' Starts as Nothing so the Finally block can release it even if reading wb.Application
        ' throws.
        Dim app As Excel.Application = Nothing
        Try
            app = wb.Application

            Dim codeBeforeAssignment As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CODEBEFOREASSIGNMENT")
            Dim codeAfterAssignment As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CODEAFTERASSIGNMENT")

            'Run VBA Macro before Input Variable Assignment
            If Not (IsNothing(codeBeforeAssignment)) AndAlso codeBeforeAssignment.Length > 0 Then
                ' Each line of the tag is one macro call. vbCrLf is listed first so a Windows line
                ' break counts as one separator, not two. StringSplitOptions.None keeps blank
                ' lines, so they are passed on as empty strings.
                Dim arrCodeBeforeAssignment() = codeBeforeAssignment.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
                For Each s As String In arrCodeBeforeAssignment
                    ' Lines run in tag order before Var is written, so these macros see the
                    ' previous variant's inputs.
                    ApplicationFunctions.ApplicationRun(s, app, wb, log)
                Next
            End If

            ' With Var Nothing, assignment, filtering, recalculation and refresh are all skipped,
            ' but the macros and the slide copy still run.
            If Not (IsNothing(Var)) Then
                ' Indicate Start of calculation timing
                Statistics.CurrentCalculationStart()

                'Assign the input Variant
                AM.PivotPointRange.Value = Var

                'Set Pivot Filters
                Dim filteringPivotField As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_FILTERINGPIVOTFIELD")
                ' Pivot filtering happens only when the template names a field; an empty or
                ' missing tag leaves every pivot table as it is.
                If Not IsNothing(filteringPivotField) AndAlso filteringPivotField.Length > 0 Then
                    ' Filtering comes after the cell assignment and before recalculation, so the
                    ' following Calculate passes see the filtered pivots.
                    SetPivotFilters(wb, filteringPivotField, Var, log)
                End If

                'Recalculate
                app.Calculate()
                app.Calculate()

                'Refresh Pivot Tables or data connections if any
                If PivotTableFunctions.WbHasPivotTables(wb) Or wb.Connections.Count > 0 Then
                    Dim disableRefresh As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_DISABLEREFRESH")
                    ' Refresh needs the tag to be the exact text "False". A missing tag compares
                    ' as an empty string, so it does not match and no refresh happens.
                    If disableRefresh = False.ToString Then
                        ' After RefreshAll, the workbook is recalculated twice again so formulas
                        ' use the refreshed data.
                        wb.RefreshAll()
                        app.Calculate()
                        app.Calculate()
                    End If
                End If

                ' Indicate End of calculation timing
                Statistics.CurrentCalculationStop()
            End If

            'Run VBA Macro after Input Variable Assignment
            If Not (IsNothing(codeAfterAssignment)) AndAlso codeAfterAssignment.Length > 0 Then
                ' The after-macros run once assignment and recalculation are done, and before the
                ' variant condition cell is read, so they can change that condition.
                Dim arrCodeAfterAssignment() = codeAfterAssignment.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
                For Each s As String In arrCodeAfterAssignment
                    ApplicationFunctions.ApplicationRun(s, app, wb, log)
                Next
            End If


            'Apply Variant if Variant condition is set to TRUE
            If IsNothing(AM.VariantConditionRange) OrElse (Not IsNothing(AM.VariantConditionRange.Value) AndAlso (AM.VariantConditionRange.Value.Equals(True) OrElse If(TypeOf AM.VariantConditionRange.Value Is Double, DirectCast(AM.VariantConditionRange.Value, Double), 0.0) = 1 OrElse TryCast(AM.VariantConditionRange.Value, String) = "1")) Then

                ' Reaching here means there is no condition range, or its value is Boolean True,
                ' the Double 1.0 or the string "1". A cell holding 1 arrives from Excel as Double
                ' 1.0 and passes; an empty cell, 0 or "yes" fails and goes to the Else branch.
                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Variant considered",
                                                                                        {"Variant", Var,
                                                                                         "Considered", 1
                                                                                             }).Serialize()))

                Dim templateSlides As PowerPoint.Slides
                Dim outputSlides As PowerPoint.Slides

                templateSlides = templatePresentation.Slides
                outputSlides = outputPresentation.Slides

                ' Output slide count before insertion. This variant's first slide is therefore
                ' startSlideCount + 1, which is passed to the slide maker and used for the section
                ' tag.
                Dim startSlideCount As Integer = outputSlides.Count
                Dim numConsideredSlides As Integer = 0

                Dim i As Integer
                Dim iCount As Integer
                Dim templateSlide As Slide
                Dim transition As SlideShowTransition
                Dim f As String

                iCount = templateSlides.Count
                For i = 1 To iCount

                    ' Checked before each template slide. Return still passes through the Finally
                    ' block, so statistics are stopped and app is released.
                    If AM.Abort Then Return

                    templateSlide = templateSlides(i)
                    transition = templateSlide.SlideShowTransition
                    ' "True" is the only tag value that turns on skipping of hidden slides.
                    f = True.ToString
                    ' A slide is skipped only when the tag is "True" and the slide is hidden. With
                    ' the tag missing, every slide is copied, hidden ones included. The copy is
                    ' loaded from templatePresentationCopyTempFilePath, slide i only, after the
                    ' current last output slide.
                    If Not (f = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_EXCLUDEHIDDENSLIDES") AndAlso transition.Hidden = Microsoft.Office.Core.MsoTriState.msoTrue) Then

                        ' Insert these template slides into the output presentation by loading the saved copy from disk
                        outputSlides.InsertFromFile(templatePresentationCopyTempFilePath, outputSlides.Count, i, i)

                        ' Memorize the slide designs
                        log.Log(New LogEntry(LoggingEventType.Information,
                                                             New JSONLogEntryBase("Memorizing Slide Design").Serialize()))
                        Dim ts As Slide = Nothing
                        Dim d As Design = Nothing

                        Try
                            ' The slide just inserted is the last one, because insertion happened
                            ' after the previous Count.
                            ts = outputSlides.Item(outputSlides.Count)
                            d = templateSlide.Design
                            ' Stores the template slide's design index on the copied slide as a
                            ' tag. A failure here is logged and the loop goes on with the next
                            ' slide.
                            PowerpointFunctions.WriteTag(ts, "SLIDEFAB_DESIGNINDEX", d.Index)
                        Catch ex As COMException
                            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error in VariantMaker while setting slide design. This might be resulting from a corrupt Powerpoint presentation design. Please check", ex).Serialize(), ex))
                        Catch ex As Exception
                            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error in VariantMaker while setting slide design. This might be resulting from a corrupt Powerpoint presentation design. Please check", ex).Serialize(), ex))
                        Finally
                            ' Released in Finally so both references are freed whether or not the
                            ' tag write failed; releasing Nothing is reached when the lookup
                            ' itself failed.
                            MarshalHelper.Release(d)
                            MarshalHelper.Release(ts)
                        End Try

                        ' Counts only inserted slides. The total goes to
                        ' Statistics.TargettedNumSlides after the loop.
                        numConsideredSlides = numConsideredSlides + 1
                    End If

                    ' Transition and slide references are released on every pass, including for
                    ' skipped slides.
                    MarshalHelper.Release(transition)
                    MarshalHelper.Release(templateSlide)

                Next

                ' Indicate that this is the highest slide that has to be considered when slide masters are processed 
                Statistics.TargettedNumSlides = numConsideredSlides

                MarshalHelper.Release(templateSlides)

                ' The slide maker works on the output presentation from the first new slide.
                ' Example: 4 output slides before, 3 template slides copied gives new slides 5 to
                ' 7, and processing starts at 5.
                Dim slideMaker As New SM_Presentation(
                                    outputPresentation,
                                    log,
                                    startSlideCount + 1)
                ' Gives the slide maker access to this instance, and through it to AM and Var.
                slideMaker.VM = Me
                Dim outputPartitiosCount = AM.OutputPartitiosPaths.Count
                ' Receives the workbook, the variant value and the shared table references, temp
                ' sheet and help presentation used during slide generation.
                Dim pCount As Integer = slideMaker.Make(wb, Var, outputFileNameRange, tableReferences, wsTemp, helpPresentation, log)
                outputPartitiosCount = AM.OutputPartitiosPaths.Count

                ' Counted after the slide maker ran, so any slides it added or removed are
                ' included.
                Dim endSlideCount As Integer = outputSlides.Count

                'set custom slide property for section (if sections should be used)
                If True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CREATESECTIONS") AndAlso Not (True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CUSTOMSORTORDER") AndAlso True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CUSTOMSORTGLOBALLY")) AndAlso endSlideCount > startSlideCount Then
                    'section names should be set
                    Dim sr As Slide = outputPresentation.Slides(startSlideCount + 1)
                    ' The section name goes onto the first slide of this variant. It needs the
                    ' CREATESECTIONS tag to be "True", not both custom sort tags "True", and at
                    ' least one new slide. The name comes from PivotPointRange as it stands now,
                    ' so an after-macro that changed the cell changes the name.
                    PowerpointFunctions.WriteTag(sr, "SLIDEFAB_SECTIONNAME", AM.PivotPointRange.Value)
                End If

                MarshalHelper.Release(outputSlides)

                ' Abort may have been set during slide generation; returning here still runs the
                ' Finally block.
                If AM.Abort Then Return

            Else
                ' Variant condition failed: no slides are copied, and the variant is recorded as
                ' excluded in statistics and in the log.
                Statistics.CurrentMarkExcluded()

                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Variant not considered",
                                                                                        {"Variant", Var,
                                                                                         "Considered", 0
                                                                                             }).Serialize()))
            End If

        Catch ex As COMException

            ' Logged and swallowed, so a failing variant does not stop the caller.
            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error in VariantMaker", ex).Serialize(), ex))

        Catch ex As Exception

            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error in VariantMaker", ex).Serialize(), ex))

        Finally
            ' Releases the Excel application reference taken from wb.
            MarshalHelper.Release(app)

            ' Runs on every path, including the early Returns after Abort.
            Statistics.CurrentStop(LoggingEventType.Warning)
        End Try

    End Sub

    ''' <summary>
    ''' Walks every worksheet, pivot table and field. In OLAP tables a field matches by
    ''' SourceCaption, otherwise by Name. On a match it turns off multiple selection, clears the
    ''' filters and sets the single page item to var. Exit For leaves only the field loop, so each
    ''' pivot table in the workbook is checked and at most one field per table is set.
    ''' </summary>
    Private Sub SetPivotFilters(wb As Microsoft.Office.Interop.Excel.Workbook, filteringPivotField As String, var As String, ByRef log As HSLogger)
        ' Declared outside the Try and updated while looping, so the outer catch can report which
        ' sheet and table were being processed.
        Dim sheetName As String = ""
        Dim ptName As String = ""

        Try
            Dim numWorksheets As Integer = wb.Worksheets.Count
            For sheetIndex = 1 To numWorksheets
                Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = wb.Worksheets(sheetIndex)
                sheetName = worksheet.Name
                Dim numPivotTables As Integer = worksheet.PivotTables().count
                For pivotIndex = 1 To numPivotTables
                    Dim pivotTable As Microsoft.Office.Interop.Excel.PivotTable = worksheet.PivotTables(pivotIndex)
                    ptName = pivotTable.Name
                    Dim numPivotFields As Integer = pivotTable.PivotFields().Count
                    For pivotFieldIndex = 1 To numPivotFields
                        Dim pivotFiled As Microsoft.Office.Interop.Excel.PivotField = pivotTable.PivotFields(pivotFieldIndex)
                        ' OLAP-ness belongs to the table's pivot cache, so every field of a table
                        ' takes the same branch.
                        If pivotTable.PivotCache.OLAP Then
                            'PivotField has to be set with Source Caption
                            If pivotFiled.SourceCaption = filteringPivotField Then
                                Try
                                    ' Failure here is only a warning; the filter is still cleared
                                    ' and set below.
                                    pivotFiled.EnableMultiplePageItems = False
                                Catch ex As COMException
                                    log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error disabling multi page item for pivot field",
                                                                                                        ex,
                                                                                                        {"worksheet", worksheet.Name,
                                                                                                            "pivot table", pivotTable.Name,
                                                                                                            "pivot field", var
                                                                                                        }).Serialize(), ex))

                                Catch ex As Exception
                                    log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error disabling multi page item for pivot field",
                                                                                                        ex,
                                                                                                        {"worksheet", worksheet.Name,
                                                                                                            "pivot table", pivotTable.Name,
                                                                                                            "pivot field", var
                                                                                                        }).Serialize(), ex))

                                End Try

                                ' Clearing first ensures only the newly assigned item stays
                                ' selected.
                                pivotFiled.ClearAllFilters()

                                ' Takes the text between the leading bracket and the first "]".
                                ' Example: "[Sales].[Region].[Region]" has its first "]" at 6, and
                                ' Substring(1, 5) gives "Sales". Without a "]", Substring throws
                                ' and the outer catch ends the whole filtering run.
                                Dim olapPath As String = pivotFiled.SourceName.Substring(1, pivotFiled.SourceName.IndexOf("]") - 1)
                                Dim olapFilter As String = ""

                                Try
                                    ' Builds a member key from the path, the configured field name
                                    ' and var. Example: path "Sales", field "Region", var "North"
                                    ' gives "[Sales].[Region].&[North]".
                                    olapFilter = "[" + olapPath + "].[" + filteringPivotField + "].&[" + var + "]"
                                    pivotFiled.CurrentPageName = olapFilter
                                    log.Log(New LogEntry(LoggingEventType.Information,
                                    New JSONLogEntryBase("Assigning pivot filter vield value",
                            {"worksheet", worksheet.Name,
                             "pivot table", pivotTable.Name,
                             "pivot field", var,
                             "olap filter", olapFilter
                            }).Serialize()))
                                    ' Stops scanning this table's fields after the first match,
                                    ' whether it succeeded or failed.
                                    Exit For

                                Catch ex As COMException
                                    log.Log(New LogEntry(LoggingEventType.Error,
                                New JSONLogEntryException("Error assigning pivot filter vield value. Most likely field not found",
                                                        ex,
                            {"worksheet", worksheet.Name,
                             "pivot table", pivotTable.Name,
                             "pivot field", var,
                             "olap filter", olapFilter
                            }).Serialize(), ex))
                                    Exit For

                                Catch ex As Exception
                                    log.Log(New LogEntry(LoggingEventType.Error,
                                New JSONLogEntryException("Error assigning pivot filter vield value. Most likely field not found",
                                                        ex,
                            {"worksheet", worksheet.Name,
                             "pivot table", pivotTable.Name,
                             "pivot field", var,
                             "olap filter", olapFilter
                            }).Serialize(), ex))
                                    Exit For
                                End Try
                            End If
                        Else
                            ' Non-OLAP fields match by their field name, compared case-sensitively
                            ' to the tag.
                            If pivotFiled.Name = filteringPivotField Then
                                Try
                                    pivotFiled.EnableMultiplePageItems = False
                                Catch ex As COMException
                                    log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error disabling multi page item for pivot field",
                                                                                                        ex,
                                                                                                        {"worksheet", worksheet.Name,
                                                                                                            "pivot table", pivotTable.Name,
                                                                                                            "pivot field", var
                                                                                                        }).Serialize(), ex))

                                Catch ex As Exception
                                    log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error disabling multi page item for pivot field",
                                                                                                        ex,
                                                                                                        {"worksheet", worksheet.Name,
                                                                                                            "pivot table", pivotTable.Name,
                                                                                                            "pivot field", var
                                                                                                        }).Serialize(), ex))

                                End Try

                                pivotFiled.ClearAllFilters()

                                Try
                                    ' Selects var as the only page item; an unknown item raises an
                                    ' error that is logged below.
                                    pivotFiled.CurrentPage = var
                                    log.Log(New LogEntry(LoggingEventType.Information,
                                    New JSONLogEntryBase("Assigning pivot filter vield value",
                            {"worksheet", worksheet.Name,
                             "pivot table", pivotTable.Name,
                             "pivot field", var
                            }).Serialize()))
                                    Exit For

                                Catch ex As COMException
                                    log.Log(New LogEntry(LoggingEventType.Error,
                                New JSONLogEntryException("Error assigning pivot filter vield value. Most likely field not found",
                                                        ex,
                            {"worksheet", worksheet.Name,
                             "pivot table", pivotTable.Name,
                             "pivot field", var
                            }).Serialize(), ex))
                                    Exit For

                                Catch ex As Exception
                                    log.Log(New LogEntry(LoggingEventType.Error,
                                New JSONLogEntryException("Error assigning pivot filter vield value. Most likely field not found",
                                                        ex,
                            {"worksheet", worksheet.Name,
                             "pivot table", pivotTable.Name,
                             "pivot field", var
                            }).Serialize(), ex))
                                    Exit For
                                End Try
                            End If

                        End If
                    Next
                Next
            Next
        Catch ex As COMException
            ' Any error outside the per-field handlers ends the scan of all remaining sheets and
            ' tables.
            log.Log(New LogEntry(LoggingEventType.Error,
                                                       New JSONLogEntryException("Overall error when trying to filter pivot table",
                                                        ex,
                        {"worksheet", sheetName,
                         "pivot name", ptName
                        }).Serialize(), ex))
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Error,
                                                       New JSONLogEntryException("Overall error when trying to filter pivot table",
                                                        ex,
                        {"worksheet", sheetName,
                         "pivot name", ptName
                        }).Serialize(), ex))
        End Try
    End Sub

    ''' <summary>
    ''' Dry run against the template presentation. Macro failures are stored as messages rather than
    ''' logged, no pivot filters are set and no statistics are recorded. Errors from assignment or
    ''' recalculation are not caught here and reach the caller. The result is never Nothing.
    ''' </summary>
    Public Function PreFlight(ByRef templatePresentation As Presentation, outputFileNameRange As Microsoft.Office.Interop.Excel.Range, ByRef wb As Microsoft.Office.Interop.Excel.Workbook) As PF_Presentation
        ' Not wrapped in a Try, so a failure here propagates to the caller.
        Dim app As Excel.Application = wb.Application

        Dim codeBeforeAssignment As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CODEBEFOREASSIGNMENT")
        Dim codeAfterAssignment As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CODEAFTERASSIGNMENT")

        Dim PF_Presentation As PF_Presentation = Nothing
        Dim VBABeforeException As String = Nothing
        Dim VBAAfterException As String = Nothing

        'Run VBA Macro before Input Variable Assignment
        Try
            If Not (IsNothing(codeBeforeAssignment)) AndAlso codeBeforeAssignment.Length > 0 Then
                Dim arrCodeBeforeAssignment() = codeBeforeAssignment.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
                For Each s As String In arrCodeBeforeAssignment
                    ' No logger is passed, so macro failures surface only as exceptions, which are
                    ' caught below.
                    ApplicationFunctions.ApplicationRun(s, app, wb, Nothing)
                Next
            End If
        Catch ex As Exception
            ' Only the message is kept, and the first failing line stops the remaining lines from
            ' running.
            VBABeforeException = ex.Message
        End Try


        ' Same assignment, recalculation and refresh rules as in Make, but without
        ' SetPivotFilters.
        If Not (IsNothing(Var)) Then
            'Assign the input Variant
            AM.PivotPointRange.Value = Var

            'Recalculate
            app.Calculate()
            app.Calculate()

            'Refresh Pivot Tables or data connections if any
            If PivotTableFunctions.WbHasPivotTables(wb) Or wb.Connections.Count > 0 Then
                Dim disableRefresh As String = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_DISABLEREFRESH")
                If disableRefresh = False.ToString Then
                    wb.RefreshAll()
                    app.Calculate()
                    app.Calculate()
                End If
            End If
        End If

        'Run VBA Macro after Input Variable Assignment
        Try
            If Not (IsNothing(codeAfterAssignment)) AndAlso codeAfterAssignment.Length > 0 Then
                Dim arrCodeAfterAssignment() = codeAfterAssignment.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
                For Each s As String In arrCodeAfterAssignment
                    ApplicationFunctions.ApplicationRun(s, app, wb, Nothing)
                Next
            End If
        Catch ex As Exception
            VBAAfterException = ex.Message
        End Try


        'Apply Variant if Variant condition is set to TRUE
        If IsNothing(AM.VariantConditionRange) OrElse (Not IsNothing(AM.VariantConditionRange.Value) AndAlso (AM.VariantConditionRange.Value.Equals(True) OrElse If(TypeOf AM.VariantConditionRange.Value Is Double, DirectCast(AM.VariantConditionRange.Value, Double), 0.0) = 1 OrElse TryCast(AM.VariantConditionRange.Value, String) = "1")) Then

            Dim templateSlides As PowerPoint.Slides

            templateSlides = templatePresentation.Slides

            ' Checks the template presentation itself from slide 1, with no logger.
            Dim slideMaker As New SM_Presentation(
                                templatePresentation,
                                Nothing,
                                1)
            slideMaker.VM = Me
            ' PF_Presentation is only assigned when the variant condition passes.
            PF_Presentation = slideMaker.PreFlight(wb, outputFileNameRange)

            If True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CREATESECTIONS") AndAlso Not (True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CUSTOMSORTORDER") AndAlso True.ToString = PowerpointFunctions.ReadTag(templatePresentation, "SLIDEFAB_CUSTOMSORTGLOBALLY")) Then
            End If

        End If

        ' A failed condition still produces a result built from the workbook, so callers always
        ' receive an object carrying Var and the macro messages.
        If IsNothing(PF_Presentation) Then
            PF_Presentation = New PF_Presentation(wb)
        End If

        ' Var and both macro messages are set on every path; a message stays Nothing when its
        ' macros ran without error or were not configured.
        PF_Presentation.Var = Var
        PF_Presentation.VBABeforeException = VBABeforeException
        PF_Presentation.VBAAfterException = VBAAfterException

        Return PF_Presentation

    End Function

End Class
