' Fills or replaces one PowerPoint shape on a slide with content from an Excel workbook, in the
' way chosen by ExportMode: cell text, a picture of a range, data written into an embedded chart,
' a formatted table, an image file, a copied Excel shape, or an Excel chart rebuilt as a native
' chart. Make resolves the source and condition ranges and skips the export unless the condition
' cell holds True or "1". It then runs one mode branch. If that branch created a new shape, the
' new shape takes over the old shape's name, z-order, box and alignment, and the old shape is
' deleted in most modes. After that, optional scale factors read from two more cells stretch the
' result, and a failed condition can delete the shape. State shared between calls lives in the
' ByRef tableReferences cache and in the scratch helpPresentation and helpWorksheet. The method
' returns True when it runs to the end, and False on an abort, on a scaling error or on an
' exception that reaches the outer handler.
Imports System.Drawing
Imports System.IO
Imports GarveVio
Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Partial Public Class SM_Shape

    ''' <summary>
    ''' Returns True when the shape was processed to the end, even if an inner step failed and was
    ''' only logged. It returns False when the abort flag of the run is seen, when scaling throws,
    ''' or when an exception escapes to the outer handler. helpPresentation is ByRef because it may
    ''' be created here on first use and passed back, so later calls reuse the same scratch
    ''' presentation. tableReferences is filled here and read by later calls for the same slide and
    ''' shape. In VB a ByRef parameter cannot be captured by a lambda, which is why some parameters
    ''' are copied into locals before the clipboard helpers are called.
    ''' </summary>
    Public Function Make(ByRef wb As Excel.Workbook, ByRef tableReferences As Dictionary(Of String, PowerPoint.Shape), ByRef helpWorksheet As Excel.Worksheet, ByRef helpPresentation As PowerPoint.Presentation, ByRef log As AltaVel.HSLogger) As Boolean
        ' Opens the statistics entry for this shape. The Finally block at the end closes it with
        ' CurrentStop, and a Return inside the Try still runs that Finally, so every early exit,
        ' including the abort returns, closes the entry it opened here.
        Statistics.Add(Shape.Name, Statistics.StatItemLevel.Shape)
        ' Stays Nothing when a mode edits the existing shape in place, as Text and LinkedElement
        ' always do. When it is set, the renaming, z-ordering, deletion of the old shape and
        ' alignment steps after the mode switch run on the new shape.
        Dim CopiedShape As PowerPoint.Shape = Nothing
        Dim ShapeToCopy As Excel.Range = Nothing
        Dim conditionRange As Excel.Range = Nothing
        ' Lets the export go ahead even when SourceAddress does not resolve to a range. This is
        ' needed for modes that do not read a source range, such as ExcelChart, whose address
        ' names a chart.
        Dim ignoreConditionText As Boolean = False
        Dim currentSlide As PowerPoint.Slide = Nothing
        Dim shapeToCopyTo As PowerPoint.Shapes = Nothing
        Dim helpShapes As Excel.Shapes = Nothing

        ' Everything up to the final Return runs inside one Try. An uncaught COM or other
        ' exception in any branch is logged, reported to Statistics and turned into a False
        ' result, and the Finally still releases the COM references and strips the prefixed tags.
        Try
            log.Log(New LogEntry(LoggingEventType.Start, New JSONLogEntryBase("Started making shape",
                "Name", Name,
                "SourceAddress", SourceAddress,
                "ConditionAddress", ConditionAddress,
                "ExportMode", ExportMode,
                "ResizeMode", ResizeMode
                ).Serialize, Nothing))
            ' Both lookups may return Nothing. The source range is tested before export, and the
            ' condition range is treated as passing when it is missing. For ExcelChart mode the
            ' source address names a chart, so the range lookup is not relied on there.
            ShapeToCopy = RangeFunctions.GetRangeFromString(wb, SourceAddress)
            conditionRange = RangeFunctions.GetRangeFromString(wb, ConditionAddress)
            ' Shape.Parent is cast straight to a Slide, so the shape is expected to sit directly
            ' on a slide. shapeToCopyTo is the slide's shape collection: every new picture, table
            ' copy or chart in the branches below is pasted or added into it.
            currentSlide = CType(Shape.Parent, PowerPoint.Slide)
            shapeToCopyTo = currentSlide.Shapes
            helpShapes = helpWorksheet.Shapes
            ' The original box is captured before any branch changes or replaces Shape. The resize
            ' and alignment passes after the mode switch work against these four values, even
            ' though Shape may then refer to a different, newly pasted object with other
            ' dimensions.
            Dim currentHeight As Single = Shape.Height
            Dim currentWidth As Single = Shape.Width
            Dim currentTop As Single = Shape.Top
            Dim currentLeft As Single = Shape.Left
            ' ExcelChart reads a chart rather than a range, and a LinkedElement whose link is to
            ' be broken works on the existing linked shape. In both cases a missing source range
            ' must not stop the export, so the flag lets the next test pass when ShapeToCopy is
            ' Nothing.
            If ExportMode = SM_ExportMode.ExcelChart OrElse (ExportMode = SM_ExportMode.LinkedElement AndAlso BreakLink AndAlso IsLinkedElement(Shape)) Then ignoreConditionText = True
            If IsInScope Then Statistics.CurrentMarkInScope()
            ' Set to True below when export is skipped (no source or failed condition) and cleared
            ' again if scaling applies. At the end a True value marks the statistics entry as
            ' excluded.
            Dim shapeIsExcludedForScaling As Boolean = False
            ' Without a source range and without a mode that can do without one, nothing is
            ' exported and the shape is only counted as excluded. The scaling block and the
            ' condition-based delete after this If still run.
            If Not IsNothing(ShapeToCopy) OrElse ignoreConditionText = True Then
                ' The export runs when there is no condition range, when the condition cell holds
                ' the Boolean True, or when its value turns into the text "1". A numeric 1 reads
                ' back as the Double 1, and CStr gives "1", so it passes. A 0, FALSE, an empty
                ' cell or any other text skips the export and marks the shape as excluded from
                ' scaling.
                If IsNothing(conditionRange) OrElse True.Equals(conditionRange.Value(Type.Missing)) OrElse CStr(conditionRange.Value(Type.Missing)) = "1" Then
                    'create shape to be used for export
                    Dim asPlaceholder As Boolean = True
                    ' Name and z-order are saved before any paste, because pasting adds the new
                    ' shape at the top of the slide's stacking order. After the switch the copy is
                    ' renamed and sent backward until it reaches this saved position.
                    Dim currentZOrder As Integer = Shape.ZOrderPosition
                    Dim currentShapeName As String = Shape.Name

                    ' Reading PlaceholderFormat throws for a shape that is not a placeholder, so
                    ' the catch marks asPlaceholder False. The string comparison is only there to
                    ' force that read and has no effect. asPlaceholder later decides whether the
                    ' original survives next to a replacement in Text, Filename and ExcelChart
                    ' modes.
                    Try
                        If Shape.PlaceholderFormat.Name = "DummyTextAlwaysFalse" Then
                        End If
                    Catch ex As Exception
                        asPlaceholder = False
                    End Try

                    Statistics.CurrentSetExportMode(ExportMode)
                    Select Case ExportMode
                        ' Text mode changes the existing shape in place and never sets
                        ' CopiedShape. The renaming, z-order and alignment steps after the switch
                        ' are therefore skipped for it, while the resize pass still depends on
                        ' ResizeModeApplicable.
                        Case SM_ExportMode.Text
                            If Shape.HasTextFrame Then
                                ' The text is written from the whole source range, but conditional
                                ' formatting is taken from its top-left cell only. A multi-cell
                                ' source is coloured as its first cell would be.
                                WriteCellTextToShape(ShapeToCopy, Shape, log)
                                ApplyExcelConditionalFormatToPowerpointShape(ShapeToCopy.Cells(1, 1), Shape, log)

                                ' The current font size is read after the text is written and
                                ' passed to FitTextToShape as its starting size. The three COM
                                ' wrappers obtained here are released at the end of this branch,
                                ' innermost first.
                                Dim textFrame As PowerPoint.TextFrame2 = Shape.TextFrame2
                                Dim textRange As TextRange2 = textFrame.TextRange
                                Dim textFont As Font2 = textRange.Font
                                PowerpointFunctions.FitTextToShape(Shape, textFont.Size, log)

                                ' Only the first hyperlink of the source range is carried over, as
                                ' a click action on the whole shape. Any failure, for example a
                                ' shape that does not support action settings, is swallowed so the
                                ' text export still counts as done.
                                Try
                                    If ShapeToCopy.Hyperlinks.Count > 0 Then
                                        With Shape.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick)
                                            .Action = PowerPoint.PpActionType.ppActionHyperlink
                                            .Hyperlink.Address = ShapeToCopy.Hyperlinks(1).Address
                                        End With
                                    End If
                                Catch ex As Exception
                                    'do nothing
                                End Try

                                MarshalHelper.Release(textFont)
                                MarshalHelper.Release(textRange)
                                MarshalHelper.Release(textFrame)
                            End If
                        Case SM_ExportMode.Picture
                            ' The range is copied as a picture and pasted onto the slide through
                            ' the retrying clipboard helper. Its Boolean result decides whether a
                            ' pasted shape is looked up at all. The clipboard is cleared whether
                            ' the paste succeeded or not, so stale content cannot be pasted by a
                            ' later shape.
                            Dim pasteSucceeded As Boolean = ClipBoardHelper.CopyPasteUntilSuccess(Sub() ShapeToCopy.CopyPicture(), Sub() shapeToCopyTo.Paste(), Function() shapeToCopyTo.Count, log, 200)
                            ClipBoardHelper.ClearClipboard(log, 100)
                            If pasteSucceeded Then
                                ' The paste appends the picture at the end of the slide's shape
                                ' collection, so the item at index Count is taken as the new
                                ' picture. CropShapeBorders then trims it against the source
                                ' range.
                                CopiedShape = shapeToCopyTo.Item(shapeToCopyTo.Count)
                                CropShapeBorders(ShapeToCopy, CopiedShape)
                            End If
                        Case SM_ExportMode.LinkedElement
                            'linked elements are not positioned at upper left corner of original shape if placed on a slide, therefore they cannot easily be aligned using their height and width
                            If Shape.HasChart Then
                                ' Only charts are handled here; a linked element that is not a
                                ' chart is left as it is. The link is broken only when BreakLink
                                ' is set and the chart data is still linked. Either way the
                                ' existing shape stays in place and CopiedShape remains Nothing.
                                Dim linkedChart As PowerPoint.Chart = Shape.Chart
                                Dim linkedChartData As PowerPoint.ChartData = linkedChart.ChartData
                                If (BreakLink AndAlso linkedChartData.IsLinked) Then
                                    Try
                                        'this sometimes spuriously gives an error, which can be avoided by calling something on LinkFormat, even "shape.linkformat.update" seems to help
                                        If Shape.LinkFormat.SourceFullName <> "NULL" Then
                                            Shape.LinkFormat.Update() 'not sure if needed
                                            Shape.LinkFormat.BreakLink()
                                        End If
                                    Catch ex As System.Runtime.InteropServices.COMException
                                        ' COM and other failures are logged with the same message
                                        ' and fields, and processing continues with the chart
                                        ' still linked. The outer Try is not reached, so Make can
                                        ' still return True.
                                        log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error breaking link for chart", ex,
                                            "Name", Name,
                                            "ConditionAddress", ConditionAddress,
                                            "ExportMode", ExportMode
                                           ).Serialize, ex))
                                    Catch ex As Exception
                                        log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error breaking link for chart", ex,
                                            "Name", Name,
                                            "ConditionAddress", ConditionAddress,
                                            "ExportMode", ExportMode
                                           ).Serialize, ex))
                                    End Try
                                End If
                                MarshalHelper.Release(linkedChartData)
                                MarshalHelper.Release(linkedChart)
                            End If
                        Case SM_ExportMode.Chart
                            ' Chart mode keeps the existing embedded chart and replaces the data
                            ' in its own workbook with the source range's values. Each series is
                            ' then pointed at the new block. A chart whose data is linked gets its
                            ' link broken instead.
                            If Shape.HasChart Then
                                Dim shapeChart As PowerPoint.Chart = Shape.Chart
                                Dim chartData As PowerPoint.ChartData = shapeChart.ChartData
                                If Not chartData.IsLinked Then
                                    Dim chartWorkbook As Excel.Workbook = Nothing
                                    Dim ws As Excel.Worksheet = Nothing
                                    Dim rangeOnHelpSheet As Excel.Range = Nothing
                                    Dim cht As PowerPoint.Chart = Nothing
                                    Dim xlWindows As Excel.Windows = Nothing
                                    Dim xlWindow As Excel.Window = Nothing
                                    Dim app As Excel.Application = Nothing
                                    Try
                                        ' The source workbook's Excel application is made
                                        ' interactive for the chart data work. The Finally of this
                                        ' block sets Interactive back to False and releases the
                                        ' application, whatever path ends the Try.
                                        app = ShapeToCopy.Application
                                        app.Interactive = True
                                        ' ChartData.Workbook is only available once
                                        ' ChartData.Activate has opened the embedded data.
                                        ' Activation is therefore retried through
                                        ' ReTryUntilSuccess before the workbook is read, and its
                                        ' window is minimised at once.
                                        MiscFunctions.ReTryUntilSuccess(Sub() shapeChart.ChartData.Activate(), log, 100, 10)

                                        chartWorkbook = CType(shapeChart.ChartData.Workbook, Excel.Workbook) 'This appears to solve a problem with empty sheets (the problem could perhaps be solved more directly through autocalculation settings)
                                        xlWindows = chartWorkbook.Windows
                                        xlWindow = xlWindows(1)
                                        xlWindow.WindowState = Excel.XlWindowState.xlMinimized

                                        ' The first worksheet of the chart's data workbook is
                                        ' cleared. A target block anchored at its A1 is obtained
                                        ' from ResizeRange with the source range, and the source
                                        ' values are copied into that block as one array
                                        ' assignment.
                                        ws = CType(chartWorkbook.Worksheets(1), Excel.Worksheet)
                                        WorksheetFunctions.ClearUsedrange(ws)
                                        rangeOnHelpSheet = RangeFunctions.ResizeRange(ws.Cells(1, 1), ShapeToCopy)

                                        rangeOnHelpSheet.Value(Type.Missing) = ShapeToCopy.Value(Type.Missing)
                                        ' NumberFormat on a multi-cell range comes back as DBNull
                                        ' when the cells do not share one format. In that case the
                                        ' first cell's format is applied to the whole help block,
                                        ' so mixed formats collapse to the top-left one. Otherwise
                                        ' the shared format is copied directly.
                                        If IsDBNull(ShapeToCopy.NumberFormat) Then
                                            'number format can not be read from array selection so take it from first cell
                                            MiscFunctions.ReTryUntilSuccess(Sub() rangeOnHelpSheet.NumberFormat = CType(ShapeToCopy.Cells(1, 1), Excel.Range).NumberFormat, Nothing, 0, 10)
                                        Else
                                            'number format is the same for each cell in the array so take the number format from the complete range
                                            rangeOnHelpSheet.Value(Type.Missing) = ShapeToCopy.Value(Type.Missing)
                                            rangeOnHelpSheet.NumberFormat = ShapeToCopy.NumberFormat
                                        End If

                                        cht = Shape.Chart

                                        ' Charts of type 119 skip the series rewiring and go to
                                        ' the axis-bound calculation in the Else branch. Every
                                        ' other type has its series rebuilt from the help block in
                                        ' the direction the chart plots by.
                                        If cht.ChartType <> CType(119, XlChartType) Then
                                            ' When the chart plots by columns, each help-block
                                            ' column after the first becomes one series. Row 1
                                            ' holds the series names and column A the categories.
                                            ' For a block A1:D5, series 1 to 3 get names from B1,
                                            ' C1 and D1, categories from A2:A5, and values from
                                            ' B2:B5, C2:C5 and D2:D5.
                                            If cht.PlotBy <> PowerPoint.XlRowCol.xlRows Then
                                                Dim helpColumns As Excel.Range = rangeOnHelpSheet.Columns
                                                For j = 2 To helpColumns.Count 'keep header out of the scope and start with 2nd column
                                                    ' Checked before every series. A True abort flag
                                                    ' ends Make at once with False, with the chart only
                                                    ' partly rewired. The Finally blocks still restore
                                                    ' Interactive and release the COM references.
                                                    If Slide.Presentation.VM.AM.Abort Then
                                                        Return False
                                                    End If

                                                    Dim seriesCollection As PowerPoint.SeriesCollection = CType(cht.SeriesCollection(), PowerPoint.SeriesCollection)
                                                    Dim ser As PowerPoint.Series
                                                    ' Series index j-1 is reused when it exists and
                                                    ' appended with NewSeries when the help block has
                                                    ' more data columns than the chart has series.
                                                    ' Existing series are fetched through
                                                    ' FullSeriesCollection, which also reaches series
                                                    ' that are filtered out.
                                                    If j - 1 > seriesCollection.Count Then 'exceeds existing series
                                                        ser = seriesCollection.NewSeries()
                                                    Else
                                                        ser = CType(cht.FullSeriesCollection(j - 1), PowerPoint.Series)
                                                    End If

                                                    Dim headerCell As Excel.Range = CType(rangeOnHelpSheet.Cells(1, j), Excel.Range)
                                                    ser.Name = CStr(headerCell.Value(Type.Missing))
                                                    MarshalHelper.Release(headerCell)
                                                    Dim helpRows As Excel.Range = rangeOnHelpSheet.Rows
                                                    ' The references are built as formula strings of the
                                                    ' form ='Sheet name'!$A$2:$A$5. The quotes allow
                                                    ' sheet names with spaces. Address gives absolute
                                                    ' references, and Resize(rows - 1) skips the header
                                                    ' row.
                                                    ser.XValues = "='" & ws.Name & "'!" & CType(rangeOnHelpSheet.Cells(2, 1), Excel.Range).Resize(helpRows.Count - 1, 1).Address
                                                    ser.Values = "='" & ws.Name & "'!" & CType(rangeOnHelpSheet.Cells(2, j), Excel.Range).Resize(helpRows.Count - 1, 1).Address
                                                    MarshalHelper.Release(helpRows)
                                                    MarshalHelper.Release(seriesCollection)
                                                    MarshalHelper.Release(ser)
                                                Next

                                                'delete empty series not purged in the loop above
                                                Dim fullSeries As PowerPoint.FullSeriesCollection = CType(cht.FullSeriesCollection(), PowerPoint.FullSeriesCollection)
                                                Dim nrOfSeriesLeft As Integer = fullSeries.Count
                                                ' Series beyond the data are deleted from the last
                                                ' one down, so each deletion leaves the lower
                                                ' indices valid. For a block with 4 columns (3 data
                                                ' series) and a chart with 5 series, k runs 5 then
                                                ' 4. When the counts already match, the loop runs
                                                ' zero times.
                                                For k = nrOfSeriesLeft To helpColumns.Count Step -1
                                                    Dim surplusSeries As PowerPoint.Series = CType(cht.FullSeriesCollection(k), PowerPoint.Series)
                                                    surplusSeries.Delete()
                                                    MarshalHelper.Release(surplusSeries)
                                                Next
                                                MarshalHelper.Release(fullSeries)
                                                MarshalHelper.Release(helpColumns)
                                            Else
                                                ' The mirror of the column branch for charts that
                                                ' plot by rows. Each help-block row after the first
                                                ' is one series, named from column A, with
                                                ' categories from row 1 and values from the rest of
                                                ' its own row.
                                                Dim helpRows As Excel.Range = rangeOnHelpSheet.Rows
                                                For j = 2 To helpRows.Count 'keep header out of the scope and start with 2nd row
                                                    If Slide.Presentation.VM.AM.Abort Then
                                                        Return False
                                                    End If

                                                    Dim seriesCollection As PowerPoint.SeriesCollection = CType(cht.SeriesCollection(), PowerPoint.SeriesCollection)
                                                    Dim ser As PowerPoint.Series
                                                    If j - 1 > seriesCollection.Count Then 'exceeds existing series
                                                        ser = seriesCollection.NewSeries()
                                                    Else
                                                        ser = CType(cht.FullSeriesCollection(j - 1), PowerPoint.Series)
                                                    End If

                                                    Dim headerCell As Excel.Range = CType(rangeOnHelpSheet.Cells(j, 1), Excel.Range)
                                                    ser.Name = CStr(headerCell.Value(Type.Missing))
                                                    MarshalHelper.Release(headerCell)
                                                    Dim helpColumns As Excel.Range = rangeOnHelpSheet.Columns
                                                    ser.XValues = "='" & ws.Name & "'!" & CType(rangeOnHelpSheet.Cells(1, 2), Excel.Range).Resize(1, helpColumns.Count - 1).Address
                                                    ser.Values = "='" & ws.Name & "'!" & CType(rangeOnHelpSheet.Cells(j, 2), Excel.Range).Resize(1, helpColumns.Count - 1).Address
                                                    MarshalHelper.Release(helpColumns)
                                                    MarshalHelper.Release(seriesCollection)
                                                    MarshalHelper.Release(ser)
                                                Next

                                                'delete empty series not purged in the loop above
                                                Dim fullSeries As PowerPoint.FullSeriesCollection = CType(cht.FullSeriesCollection(), PowerPoint.FullSeriesCollection)
                                                Dim nrOfSeriesLeft As Integer = fullSeries.Count
                                                ' Same clean-up as in the column branch: series at
                                                ' index helpRows.Count and higher are removed from
                                                ' the top down, because the block's rows minus the
                                                ' header give exactly helpRows.Count - 1 series.
                                                For k = nrOfSeriesLeft To helpRows.Count Step -1
                                                    Dim surplusSeries As PowerPoint.Series = CType(cht.FullSeriesCollection(k), PowerPoint.Series)
                                                    surplusSeries.Delete()
                                                    MarshalHelper.Release(surplusSeries)
                                                Next
                                                MarshalHelper.Release(fullSeries)
                                                MarshalHelper.Release(helpRows)
                                            End If
                                        Else
                                            'chart is of waterfall type
                                            If Shape.Tags(TAG_AdjustWaterfallScale) = True.ToString Then
                                                ' Axis bounds are only computed when the shape
                                                ' carries the adjust-scale tag set to "True". Values
                                                ' come from the source range's second column below
                                                ' its header row, matched point by point with the
                                                ' first series of the chart. The bounds are not
                                                ' applied here; they are stored in tags for a later
                                                ' processing step.
                                                Dim series As PowerPoint.Series = cht.SeriesCollection.Item(1)

                                                ' negmax is a running cumulative total that restarts
                                                ' at the first point and at every total point.
                                                ' negmin keeps the highest value that running total
                                                ' reaches, and min keeps its lowest. posmax and
                                                ' posmin record the extremes of the total points
                                                ' alone.
                                                Dim posmax As Double = Double.MinValue
                                                Dim posmin As Double = Double.MaxValue
                                                Dim negmax As Double = 0
                                                Dim negmin As Double = Double.MinValue
                                                Dim min As Double = Double.MaxValue
                                                Dim data(,) As Object
                                                'compare first only with column B!
                                                data = DirectCast(CType(ShapeToCopy.Columns(2).offset(1).resize(ShapeToCopy.Rows.Count - 1), Excel.Range).Value2, Object(,))

                                                ' Worked example with values 100, -30, 20 and a
                                                ' total of 90. The running totals are 100, 70 and
                                                ' 90, then 90 again at the total, so negmin = 100
                                                ' and min = 70, while posmax = posmin = 90. Below,
                                                ' max = max(100, 90) = 100, newmin = min(70, 90) =
                                                ' 70, and range = 30.
                                                For i = 1 To series.Points.count
                                                    If i = 1 OrElse series.Points(i).isTotal Then
                                                        negmax = data(i, 1)
                                                    Else
                                                        negmax += data(i, 1)
                                                    End If
                                                    If negmax > negmin Then negmin = negmax
                                                    If negmax < min Then min = negmax

                                                    ' Total points are also recorded on their own,
                                                    ' because their bar starts from zero rather than
                                                    ' from the running total, so their value alone must
                                                    ' also fit inside the axis.
                                                    If series.Points(i).isTotal Then 'only needed for total column, because non-total columns are covered by negmin and negmax
                                                        If data(i, 1) > posmax Then posmax = data(i, 1)
                                                        If data(i, 1) < posmin Then posmin = data(i, 1)
                                                    End If
                                                Next

                                                Dim max As Double = Math.Max(negmin, posmax)
                                                Dim newmin As Double = Math.Min(min, posmin)
                                                Dim range As Double = Math.Abs(max - newmin)

                                                ' With a zero span (all values equal) no margin or
                                                ' rounding is applied, and the raw max and newmin
                                                ' are written to the tags unchanged. Doubles
                                                ' declared without a value start at 0 in VB, so
                                                ' negfac and posfac add nothing when their guard
                                                ' skips them.
                                                If range <> 0 Then
                                                    Dim negfac As Double
                                                    Dim posfac As Double
                                                    'Only add an extra 10% margin if the values cover both negative and positive values
                                                    If (max >= 0 And newmin >= 0) Then
                                                        'Positive values only so add extra margin
                                                        'Only add margin below if the minimum is non-zero
                                                        If negmin <> 0 Then
                                                            ' negfac is the share of the peak that the running
                                                            ' total falls back by. It lowers the axis minimum by
                                                            ' that share. In the example above negfac = (100 -
                                                            ' 70) / 100 = 0.3, so newmin = 70 × 0.7 = 49 after
                                                            ' the margin has raised max to 100 + 0.1 × 30 = 103.
                                                            negfac = (negmin - min) / negmin 'used to adjust minimum scale value if large gap between the running maximum and minimum
                                                        End If

                                                        max += (0.1 * range)
                                                        newmin = newmin * (1 - negfac) 'adjust minimum scale value as calculated above

                                                        'correct if based on starting from 0 for waterfall diagrams with a positive net result if the gap between max and newmin is large
                                                        If (max > 0 AndAlso newmin > 0) AndAlso ((max - newmin) / max >= 0.8) Then
                                                            newmin = 0
                                                        End If
                                                    ElseIf (max <= 0 And newmin <= 0) Then
                                                        'Negative values only so add extra margin
                                                        'Only add margin if the minimum is non-zero
                                                        If min <> 0 Then
                                                            ' The mirror for all-negative data. Running totals
                                                            ' of -100, -70 and -90 give min = -100 and negmin =
                                                            ' -70, so posfac = (-100 + 70) / -100 = 0.3. With
                                                            ' max = -70 and newmin = -100, the margin moves
                                                            ' newmin to -103 and max becomes -70 × 0.7 = -49.
                                                            posfac = (min - negmin) / min 'used to adjust maximum scale value if large gap between the running minimum and maximum
                                                        End If

                                                        newmin -= (0.1 * range) 'Deliberately subtract 10% margin in the direction of the negative axis
                                                        max = max * (1 - posfac) 'adjust maximum scale value as calculated above

                                                        'correct if based on starting from 0 for waterfall diagrams with a negative result if the gap between max and newmin is large
                                                        If (newmin < 0 AndAlso max < 0) AndAlso ((newmin - max) / newmin >= 0.8) Then
                                                            max = 0
                                                        End If
                                                    Else
                                                        'Mixed values
                                                        max += (0.1 * range)
                                                        ' When the data crosses zero, both ends get a 10 %
                                                        ' margin of the span. With max 50 and newmin -20
                                                        ' (span 70), the bounds become 57 and -27.
                                                        newmin -= (0.1 * range)
                                                    End If
                                                    ' The span is measured again after the margins and
                                                    ' adjustments, because the rounding step below is
                                                    ' chosen from the final span and not the raw one.
                                                    range = Math.Abs(max - newmin)

                                                    If range > 1 Then
                                                        ' For spans above 1, the step is one tenth of the
                                                        ' span's largest power of ten. max is rounded up and
                                                        ' newmin down to that step, so the axis only widens.
                                                        ' A span of 546 gives floor(log10 546) - 1 = 1, a
                                                        ' step of 10, so 1033 becomes 1040 and 487 becomes
                                                        ' 480.
                                                        Dim nearestUpperOrderOfMagnitude As Double = Math.Floor(Math.Log10(range)) - 1
                                                        max = Math.Ceiling(max / (10 ^ nearestUpperOrderOfMagnitude)) * (10 ^ nearestUpperOrderOfMagnitude)
                                                        newmin = Math.Floor(newmin / (10 ^ nearestUpperOrderOfMagnitude)) * (10 ^ nearestUpperOrderOfMagnitude)
                                                    Else
                                                        ' For spans up to 1, the step is taken from the
                                                        ' reciprocal, so small ranges get finer steps. A
                                                        ' span of 0.25 gives floor(log10 4) + 1 = 1, a step
                                                        ' of 0.1, so 0.43 rounds up to 0.5. A span of
                                                        ' exactly 1 also gives a step of 0.1.
                                                        Dim nearestUpperOrderOfMagnitude As Double = Math.Floor(Math.Log10(1 / range)) + 1
                                                        max = Math.Ceiling(max * (10 ^ nearestUpperOrderOfMagnitude)) / (10 ^ nearestUpperOrderOfMagnitude)
                                                        newmin = Math.Floor(newmin * (10 ^ nearestUpperOrderOfMagnitude)) / (10 ^ nearestUpperOrderOfMagnitude)
                                                    End If

                                                End If
                                                ' The bounds are stored as shape tags rather than
                                                ' set on the axis. The post-processing flag is set
                                                ' on the shape, on its slide and on the
                                                ' presentation, so that a later step can find every
                                                ' chart that needs these values applied.
                                                Shape.Tags.Add(TAG_ValueAxisMaximumScale, max)
                                                Shape.Tags.Add(TAG_ValueAxisMinimumScale, newmin)
                                                Shape.Tags.Add(TAG_PostProcessingForShape, True.ToString)
                                                Slide.Slide.Tags.Add(TAG_PostProcessingForShape, True.ToString)
                                                Slide.Presentation.PptPres.Tags.Add("SLIDEFABPP_REQUIRED", True.ToString)
                                            End If
                                        End If

                                        ' The chart data window is closed only when the whole
                                        ' transfer ran without an exception. After an error the
                                        ' catch blocks log the failure and the Finally releases
                                        ' the window object without closing it.
                                        xlWindow.Close()

                                    Catch comException As System.Runtime.InteropServices.COMException
                                        ' Chart data failures are logged with the source value and
                                        ' do not end Make. The chart keeps whatever series were
                                        ' written before the error, and the Finally switches
                                        ' Interactive back off.
                                        log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error setting data for chart", comException,
                                            "Name", Name,
                                            "SourceAddress", SourceAddress,
                                            "ConditionAddress", ConditionAddress,
                                            "ExportMode", ExportMode,
                                            "ResizeMode", ResizeMode,
                                            "SourceValue", ShapeToCopy.Value(Type.Missing)
                                        ).Serialize, comException))
                                    Catch ex As Exception
                                        log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error setting data for chart", ex,
                                            "Name", Name,
                                            "SourceAddress", SourceAddress,
                                            "ConditionAddress", ConditionAddress,
                                            "ExportMode", ExportMode,
                                            "ResizeMode", ResizeMode,
                                            "SourceValue", ShapeToCopy.Value(Type.Missing)
                                        ).Serialize, ex))
                                    Finally
                                        ' Runs on success, on a caught exception and on the abort
                                        ' returns in the loops above. Interactive goes back to
                                        ' False, and each COM reference taken in this block is
                                        ' released.
                                        If Not IsNothing(app) Then
                                            app.Interactive = False
                                            MarshalHelper.Release(app)
                                        End If
                                        MarshalHelper.Release(cht)
                                        MarshalHelper.Release(rangeOnHelpSheet)
                                        MarshalHelper.Release(ws)
                                        MarshalHelper.Release(chartWorkbook)
                                        MarshalHelper.Release(xlWindow)
                                        MarshalHelper.Release(xlWindows)
                                    End Try
                                Else
                                    ' For a linked chart, Chart mode does no data copy and only
                                    ' updates and breaks the link, so the chart keeps a static
                                    ' copy of its data. Unlike LinkedElement mode, an exception
                                    ' here is not caught locally and ends Make through the outer
                                    ' handler.
                                    If Shape.LinkFormat.SourceFullName <> "NULL" Then
                                        Shape.LinkFormat.Update()
                                        Shape.LinkFormat.BreakLink()
                                    End If
                                End If
                                MarshalHelper.Release(chartData)
                                MarshalHelper.Release(shapeChart)
                            End If
                        Case SM_ExportMode.Table
#Region "Table"
                            ' Table mode first clears the list-object formatting on the source. It
                            ' pastes a cached copy of the original table onto the slide, then
                            ' copies each cell's formatting and text into it and removes empty
                            ' rows and columns if asked. Row and column counts are read before
                            ' anything changes, so the loops use the source range's size.
                            Dim tableRows As Excel.Range = ShapeToCopy.Rows
                            Dim tableColumns As Excel.Range = ShapeToCopy.Columns
                            Dim nrOfRows As Integer = tableRows.Count
                            Dim nrOfCols As Integer = tableColumns.Count
                            Dim previousFormatting As New Dictionary(Of String, String)
                            Dim pptTable As PowerPoint.Table = Shape.Table
                            Try
                                previousFormatting = ListObjectFunctions.ClearListobjectFormatting(ShapeToCopy, log)
                                ' The cache key joins the slide's SLIDEFAB_SLIDEID tag and the
                                ' shape id, so a slide tag of ABC and shape id 7 give "ABC_7".
                                ' Only the first call for a key fits the original table's rows and
                                ' columns to the source and stores a copy. Later calls reuse that
                                ' stored copy as their template.
                                If Not tableReferences.ContainsKey(PowerpointFunctions.ReadTag(currentSlide, "SLIDEFAB_SLIDEID") & "_" & Shape.Id) Then
                                    PowerpointFunctions.AdaptTableRowsAndColumns(pptTable, ShapeToCopy)
                                    ' The scratch presentation is created without a window on
                                    ' first use. A slide with a new custom layout is added if it
                                    ' has none. Because the parameter is ByRef, the caller keeps
                                    ' this presentation for later shapes.
                                    If IsNothing(helpPresentation) Then
                                        Dim pptApplication As PowerPoint.Application = currentSlide.Application
                                        helpPresentation = pptApplication.Presentations.Add(MsoTriState.msoFalse)
                                        If helpPresentation.Slides.Count = 0 Then
                                            helpPresentation.Slides.AddSlide(helpPresentation.Slides.Count + 1, helpPresentation.SlideMaster.CustomLayouts.Add(1))
                                        End If
                                        MarshalHelper.Release(pptApplication)
                                    End If
                                    If Not IsNothing(helpPresentation) Then
                                        Dim helpSlides As PowerPoint.Slides = Nothing
                                        Dim helpSlide As PowerPoint.Slide = Nothing
                                        Dim helpSlideShapes As PowerPoint.Shapes = Nothing
                                        Try
                                            helpSlides = helpPresentation.Slides
                                            helpSlide = helpSlides(1)
                                            helpSlideShapes = helpSlide.Shapes
                                            ' The fitted original table is pasted onto the scratch
                                            ' slide, and the last shape there is cached under the
                                            ' key. If any step throws, nothing is cached, the
                                            ' lookup below fails, and the text pass then writes
                                            ' into the original table instead of a copy.
                                            ClipBoardHelper.CopyPasteUntilSuccess(Sub() Shape.Copy(), Sub() helpSlideShapes.Paste(), Function() helpSlideShapes.Count, log, 200)
                                            ClipBoardHelper.ClearClipboard(log, 100)
                                            tableReferences.Add(PowerpointFunctions.ReadTag(currentSlide, "SLIDEFAB_SLIDEID") & "_" & Shape.Id, helpSlideShapes(helpSlideShapes.Count))
                                        Catch comException As System.Runtime.InteropServices.COMException
                                            'do nothing
                                        Catch ex As Exception
                                            'do nothing
                                        Finally
                                            MarshalHelper.Release(helpSlideShapes)
                                            MarshalHelper.Release(helpSlide)
                                            MarshalHelper.Release(helpSlides)
                                            helpSlideShapes = Nothing
                                            helpSlides = Nothing
                                            helpSlide = Nothing
                                        End Try
                                    End If
                                End If

                                Dim tableToCopyTo As PowerPoint.Shape = Nothing
                                ' On a cache hit the stored template is pasted onto the slide as a
                                ' new shape, and pptTable is switched to it. From here on,
                                ' formatting and text go into the copy, which later replaces the
                                ' original.
                                If tableReferences.TryGetValue(PowerpointFunctions.ReadTag(currentSlide, "SLIDEFAB_SLIDEID") & "_" & Shape.Id, tableToCopyTo) Then
                                    ClipBoardHelper.CopyPasteUntilSuccess(Sub() tableToCopyTo.Copy(), Sub() shapeToCopyTo.Paste(), Function() shapeToCopyTo.Count, log, 200)
                                    ClipBoardHelper.ClearClipboard(log, 100)
                                    CopiedShape = shapeToCopyTo.Item(shapeToCopyTo.Count)
                                    pptTable = CopiedShape.Table

                                    ' Formatting is copied cell by cell from the source range to
                                    ' the same position in the table. A failure in one cell is
                                    ' skipped so the rest still get their format. The abort flag
                                    ' is checked before and after every cell.
                                    For i = 1 To nrOfRows
                                        For j = 1 To nrOfCols
                                            If Slide.Presentation.VM.AM.Abort Then
                                                Return False
                                            End If
                                            Try
                                                Dim cellRange As Excel.Range = ShapeToCopy.Cells(i, j)
                                                Dim pptCell As PowerPoint.Cell = pptTable.Cell(i, j)
                                                AssignFromExcelRangeFormattingToPowerpointCell(cellRange, pptCell, log)
                                            Catch ex As Exception
                                                'do nothing
                                            End Try
                                            If Slide.Presentation.VM.AM.Abort Then
                                                Return False
                                            End If
                                        Next
                                    Next
                                End If

                                ' Text is written cell by cell. A cell is skipped when it lies
                                ' inside a merged area but is not its top-left cell, or when its
                                ' value is Nothing. If A1:B1 is merged, cell (1, 2) is skipped
                                ' because its MergeArea.Column of 1 is less than 2.
                                For i = 1 To nrOfRows
                                    For j = 1 To nrOfCols
                                        If Slide.Presentation.VM.AM.Abort Then
                                            Return False
                                        End If
                                        Dim sourceCell As Excel.Range = ShapeToCopy.Cells(i, j)
                                        If Not (sourceCell.MergeCells AndAlso (sourceCell.MergeArea.Row < sourceCell.Row OrElse sourceCell.MergeArea.Column < sourceCell.Column)) AndAlso sourceCell.Value(Type.Missing) IsNot Nothing Then
                                            Dim targetCell As PowerPoint.Cell = pptTable.Cell(i, j)
                                            Dim targetShape As PowerPoint.Shape = targetCell.Shape
                                            Dim targetTextFrame As PowerPoint.TextFrame = targetShape.TextFrame
                                            Dim targetTextRange As PowerPoint.TextRange = targetTextFrame.TextRange
                                            ' Range.Text gives the value as Excel displays it, so
                                            ' 0.5 formatted as a percentage arrives as "50%".
                                            ' Text-only formatting is then applied to the text
                                            ' just written.
                                            targetTextRange.Text = CStr(sourceCell.Text)
                                            AssignFromExcelRangeFormattingToPowerpointCellTextOnly(sourceCell, targetCell, log)
                                            MarshalHelper.Release(targetTextRange)
                                            MarshalHelper.Release(targetTextFrame)
                                            MarshalHelper.Release(targetShape)
                                            MarshalHelper.Release(targetCell)
                                        End If
                                        MarshalHelper.Release(sourceCell)
                                        If Slide.Presentation.VM.AM.Abort Then
                                            Return False
                                        End If
                                    Next
                                Next

                                'remove empty rows
                                If IfTableRemoveEmptyRows Then
                                    ' Rows are checked from the bottom up, so deleting row i does
                                    ' not move rows that are still to be checked. A row counts as
                                    ' empty only if none of its cells has text. The first cell
                                    ' with text ends that row's scan.
                                    Dim rows As PowerPoint.Rows = pptTable.Rows
                                    Dim cols As PowerPoint.Columns = pptTable.Columns

                                    For i = rows.Count To 1 Step -1
                                        Dim emptyRow As Boolean = True
                                        For j = 1 To cols.Count
                                            If Slide.Presentation.VM.AM.Abort Then
                                                Return False
                                            End If
                                            Dim checkCell As PowerPoint.Cell = pptTable.Cell(i, j)
                                            Dim checkShape As PowerPoint.Shape = checkCell.Shape
                                            If checkShape.HasTextFrame = MsoTriState.msoTrue Then
                                                Dim checkTextFrame As PowerPoint.TextFrame2 = checkShape.TextFrame2
                                                If checkTextFrame.HasText = MsoTriState.msoTrue Then
                                                    Dim checkTextRange As TextRange2 = checkTextFrame.TextRange
                                                    ' In VB, comparing a String with Nothing treats
                                                    ' Nothing as the empty string, so a text frame whose
                                                    ' text is "" also counts as empty here.
                                                    If checkTextRange.Text <> Nothing Then
                                                        emptyRow = False
                                                    End If
                                                    MarshalHelper.Release(checkTextRange)
                                                End If
                                                MarshalHelper.Release(checkTextFrame)
                                            End If
                                            MarshalHelper.Release(checkShape)
                                            MarshalHelper.Release(checkCell)
                                            If Not emptyRow Then Exit For
                                        Next
                                        If emptyRow Then rows(i).Delete()
                                    Next

                                    MarshalHelper.Release(rows)
                                    MarshalHelper.Release(cols)
                                End If

                                'remove empty columns
                                If IfTableRemoveEmptyColumns Then
                                    ' Columns are checked from right to left for the same reason
                                    ' as rows: deleting column i leaves the lower indices valid. A
                                    ' column is kept as soon as any of its cells holds text.
                                    Dim rows As PowerPoint.Rows = pptTable.Rows
                                    Dim cols As PowerPoint.Columns = pptTable.Columns
                                    For i = cols.Count To 1 Step -1
                                        Dim emptyColumn As Boolean = True
                                        For j = rows.Count To 1 Step -1
                                            If Slide.Presentation.VM.AM.Abort Then
                                                Return False
                                            End If
                                            Dim checkCell As PowerPoint.Cell = pptTable.Cell(j, i)
                                            Dim checkShape As PowerPoint.Shape = checkCell.Shape
                                            If checkShape.HasTextFrame = MsoTriState.msoTrue Then
                                                Dim checkTextFrame As PowerPoint.TextFrame2 = checkShape.TextFrame2
                                                If checkTextFrame.HasText = MsoTriState.msoTrue Then
                                                    Dim checkTextRange As TextRange2 = checkTextFrame.TextRange
                                                    If checkTextRange.Text <> Nothing Then
                                                        emptyColumn = False
                                                    End If
                                                    MarshalHelper.Release(checkTextRange)
                                                End If
                                                MarshalHelper.Release(checkTextFrame)
                                            End If
                                            MarshalHelper.Release(checkShape)
                                            MarshalHelper.Release(checkCell)
                                            If Not emptyColumn Then Exit For
                                        Next

                                        If emptyColumn Then
                                            ' Before a non-first column is deleted, its visible
                                            ' right borders are copied, row by row, onto the
                                            ' column to its left with colour, dash style, weight
                                            ' and transparency. This keeps an outer right edge.
                                            ' Deleting an empty last column 5 moves its right
                                            ' border line onto column 4.
                                            If i > 1 Then
                                                Dim cellFrom As PowerPoint.Cell = Nothing
                                                Dim cellTo As PowerPoint.Cell = Nothing
                                                Dim borderFrom As PowerPoint.Borders = Nothing
                                                Dim borderTo As PowerPoint.Borders = Nothing
                                                Dim rowBorderFrom As PowerPoint.LineFormat = Nothing
                                                Dim rowBorderTo As PowerPoint.LineFormat = Nothing
                                                Try
                                                    For k = rows.Count To 1 Step -1
                                                        cellFrom = pptTable.Cell(k, i)
                                                        cellTo = pptTable.Cell(k, i - 1)
                                                        borderFrom = cellFrom.Borders
                                                        borderTo = cellTo.Borders
                                                        rowBorderFrom = borderFrom(PowerPoint.PpBorderType.ppBorderRight)
                                                        rowBorderTo = borderTo(PowerPoint.PpBorderType.ppBorderRight)
                                                        If rowBorderFrom.Visible = MsoTriState.msoTrue Then
                                                            rowBorderTo.Visible = MsoTriState.msoTrue
                                                            rowBorderTo.ForeColor.RGB = rowBorderFrom.ForeColor.RGB
                                                            rowBorderTo.DashStyle = rowBorderFrom.DashStyle
                                                            rowBorderTo.Weight = rowBorderFrom.Weight
                                                            rowBorderTo.Transparency = rowBorderFrom.Transparency
                                                        End If
                                                    Next
                                                Catch comException As System.Runtime.InteropServices.COMException
                                                    ' A failure while moving borders is logged, and the
                                                    ' empty column is still deleted, so only the border
                                                    ' styling can be lost.
                                                    log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error moving table border for deleted column", comException,
                                                        "Name", Name,
                                                        "SourceAddress", SourceAddress,
                                                        "ConditionAddress", ConditionAddress,
                                                        "ExportMode", ExportMode,
                                                        "ResizeMode", ResizeMode,
                                                        "SourceValue", ShapeToCopy.Value(Type.Missing)
                                                    ).Serialize, comException))
                                                Catch ex As Exception
                                                    log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error moving table border for deleted column", ex,
                                                        "Name", Name,
                                                        "SourceAddress", SourceAddress,
                                                        "ConditionAddress", ConditionAddress,
                                                        "ExportMode", ExportMode,
                                                        "ResizeMode", ResizeMode,
                                                        "SourceValue", ShapeToCopy.Value(Type.Missing)
                                                    ).Serialize, ex))
                                                Finally
                                                    MarshalHelper.Release(rowBorderFrom)
                                                    MarshalHelper.Release(rowBorderTo)
                                                    MarshalHelper.Release(borderFrom)
                                                    MarshalHelper.Release(borderTo)
                                                    MarshalHelper.Release(cellFrom)
                                                    MarshalHelper.Release(cellTo)
                                                End Try
                                            End If
                                            cols(i).Delete()
                                        End If
                                    Next
                                    ' After columns are removed, the copy is set back to the
                                    ' original box, so the remaining columns widen to fill the
                                    ' width the removed ones took.
                                    CopiedShape.Width = currentWidth
                                    CopiedShape.Height = currentHeight
                                    MarshalHelper.Release(rows)
                                    MarshalHelper.Release(cols)
                                End If
                            Catch comException As System.Runtime.InteropServices.COMException
                                ' A failure anywhere in table building is logged with the source
                                ' value and clears the Shape reference. The Finally still puts
                                ' back the list-object formatting that was cleared at the start.
                                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error creating table", comException,
                                    "Name", Name,
                                    "SourceAddress", SourceAddress,
                                    "ConditionAddress", ConditionAddress,
                                    "ExportMode", ExportMode,
                                    "ResizeMode", ResizeMode,
                                    "SourceValue", ShapeToCopy.Value(Type.Missing)
                                ).Serialize, comException))
                                Shape = Nothing
                            Catch ex As Exception
                                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error creating table", ex,
                                    "Name", Name,
                                    "SourceAddress", SourceAddress,
                                    "ConditionAddress", ConditionAddress,
                                    "ExportMode", ExportMode,
                                    "ResizeMode", ResizeMode,
                                    "SourceValue", ShapeToCopy.Value(Type.Missing)
                                ).Serialize, ex))
                                Shape = Nothing
                            Finally
                                ' The list-object formatting is reapplied only when the clearing
                                ' step returned something, so a plain range without a list object
                                ' is left as it is.
                                If Not IsNothing(previousFormatting) AndAlso previousFormatting.Count > 0 Then ListObjectFunctions.ReapplyListobjectFormatting(ShapeToCopy, previousFormatting, log)
                                MarshalHelper.Release(tableRows)
                                MarshalHelper.Release(tableColumns)
                                MarshalHelper.Release(pptTable)
                            End Try
#End Region
                        Case SM_ExportMode.Filename
                            ' The first source cell is read as a file path. If no file exists at
                            ' that path, it is tried again relative to the workbook's folder, so
                            ' "img\logo.png" is looked up next to the workbook.
                            Dim fileName = CType(CType(ShapeToCopy.Cells(1, 1), Excel.Range).Value2, String)
                            If Not File.Exists(fileName) Then fileName = Path.Combine(wb.Path, fileName)
                            If File.Exists(fileName) Then
                                Dim height As Single = 0
                                Dim width As Single = 0
                                Try
                                    ' The bitmap is only opened to read its pixel size, and only
                                    ' when a resize mode needs it. The Using block disposes it,
                                    ' which frees the file before PowerPoint inserts it.
                                    If ResizeMode <> SM_ResizeMode.NoResize Then
                                        Using MyImage As New Bitmap(fileName)
                                            If Not IsNothing(MyImage) Then
                                                height = MyImage.Height
                                                width = MyImage.Width
                                            End If
                                        End Using
                                    End If
                                    ' Pixel sizes are scaled into the original box in points. For
                                    ' an 800 × 400 image and a 200 × 150 box: ResizeHeight gives
                                    ' 200 × 100, and ResizeWidth gives 300 × 150. ScaleToFit
                                    ' compares 800/200 = 4 with 400/150 ≈ 2.67, takes the Else
                                    ' branch and also gives 200 × 100, which fits in the box.
                                    Select Case ResizeMode
                                        Case SM_ResizeMode.NoResize
                                            width = currentWidth
                                            height = currentHeight
                                        Case SM_ResizeMode.ResizeHeight 'match width of Shape
                                            height = currentWidth * height / width
                                            width = currentWidth
                                        Case SM_ResizeMode.ResizeWidth 'match height of Shape
                                            width = currentHeight * width / height
                                            height = currentHeight
                                        Case SM_ResizeMode.ScaleToFit
                                            'scaleToFit
                                            If width / currentWidth < height / currentHeight Then
                                                width = currentHeight * width / height
                                                height = currentHeight
                                            Else
                                                height = currentWidth * height / width
                                                width = currentWidth
                                            End If
                                    End Select
                                    ' AddPicture2 with compression is used when the PowerPoint
                                    ' major version is above 14, and plain AddPicture otherwise.
                                    ' In both cases the image is embedded rather than linked and
                                    ' placed at the original shape's top-left corner.
                                    If PowerpointFunctions.GetPowerPointVersionMajor(currentSlide) > 14 Then
                                        CopiedShape = shapeToCopyTo.AddPicture2 _
                                            (fileName, MsoTriState.msoFalse, MsoTriState.msoTrue, Shape.Left, Shape.Top, width, height, MsoPictureCompress.msoPictureCompressTrue)
                                    Else
                                        CopiedShape = shapeToCopyTo.AddPicture _
                                            (fileName, MsoTriState.msoFalse, MsoTriState.msoTrue, Shape.Left, Shape.Top, width, height)
                                    End If
                                    Try
                                        If Not IsNothing(CopiedShape) AndAlso Not IsNothing(Shape) Then
                                            ' PickUp and Apply carry the original shape's
                                            ' formatting, such as its outline, over to the new
                                            ' picture. A COM failure here only loses that
                                            ' formatting.
                                            Shape.PickUp()
                                            CopiedShape.Apply()
                                        End If
                                    Catch comException As System.Runtime.InteropServices.COMException
                                        'do nothing
                                    End Try

                                Catch ex As Exception
                                    ' Load or insert errors are logged with the resolved file
                                    ' name. If no picture was created, CopiedShape stays Nothing
                                    ' and the original shape stays as it was.
                                    log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error loading image", ex,
                                        "Name", Name,
                                        "SourceAddress", SourceAddress,
                                        "ConditionAddress", ConditionAddress,
                                        "ExportMode", ExportMode,
                                        "ResizeMode", ResizeMode,
                                        "SourceValue", ShapeToCopy.Value(Type.Missing),
                                        "Filename", fileName
                                    ).Serialize, ex))

                                End Try
                            Else
                                ' When the file cannot be found, a message is written into the
                                ' original shape (if it can hold text) and logged as an exception.
                                ' The export still counts as done.
                                If Shape.HasTextFrame Then
                                    WriteTextToShape("File """ & fileName & """ not found in Excel", Shape, Nothing, Nothing)
                                End If
                                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryBase("File not found",
                                    "Name", Name,
                                    "SourceAddress", SourceAddress,
                                    "ConditionAddress", ConditionAddress,
                                    "ExportMode", ExportMode,
                                    "ResizeMode", ResizeMode,
                                    "SourceValue", ShapeToCopy.Value(Type.Missing),
                                    "Filename", fileName
                                ).Serialize, Nothing))
                            End If
                        Case SM_ExportMode.Shape
                            ' Shape mode reads the name of an Excel shape from the first source
                            ' cell. It pastes that shape onto the scratch worksheet, sizes it to
                            ' the original box there, and brings it to the slide as a picture, so
                            ' the result does not depend on how PowerPoint would treat the live
                            ' object.
                            Dim firstCellInShapeFile As Excel.Range = Nothing
                            Dim currentShape As Excel.Shape = Nothing
                            Dim temporyHelperShape As Excel.Shape = Nothing
                            Dim pasteSuccess As Boolean = False
                            Try
                                firstCellInShapeFile = ShapeToCopy.Cells(1, 1)
                                currentShape = RangeFunctions.GetShapeFromString(wb, CStr(firstCellInShapeFile.Value2))
                                If Not IsNothing(currentShape) Then 'if nothing, write error message in Powerpoint
                                    ' The slide's shape count before the paste is kept. A later
                                    ' check requires the count to have grown before the last shape
                                    ' is taken as the pasted picture.
                                    Dim nrOfShapes As Integer = shapeToCopyTo.Count
                                    Dim helpSheet As Excel.Worksheet = helpWorksheet

                                    ' helpSheet is a local copy of the ByRef helpWorksheet
                                    ' parameter, because VB does not let a lambda use a ByRef
                                    ' parameter. It is set to Nothing right after, rather than
                                    ' released, because the worksheet belongs to the caller.
                                    Dim success As Boolean = ClipBoardHelper.CopyPasteUntilSuccess(Sub() currentShape.Copy(), Sub() helpSheet.Paste(), Function() helpShapes.Count, log, 200)
                                    ClipBoardHelper.ClearClipboard(log, 100)
                                    helpSheet = Nothing

                                    If success Then
                                        ' The first shape on the scratch sheet is taken as the
                                        ' pasted copy. This relies on the sheet being empty
                                        ' beforehand, which the Delete at the end of this branch
                                        ' keeps true for the next call.
                                        temporyHelperShape = CType(helpShapes.Cast(Of Object)().ElementAtOrDefault(0), Excel.Shape)
                                        Dim width As Single = temporyHelperShape.Width
                                        Dim height As Single = temporyHelperShape.Height

                                        Dim textOccurred As MsoTriState
                                        ' textOccurred is filled by SetIndirectShapeFontSize and
                                        ' decides, after resizing, whether the helper's font is
                                        ' rescaled to keep its text in proportion.
                                        SetIndirectShapeFontSize(currentShape, temporyHelperShape, textOccurred)

                                        ' tempResizeMode records which dimension ScaleToFit
                                        ' actually set. The font step then scales by the ratio of
                                        ' that dimension rather than the other.
                                        Dim tempResizeMode As SM_ResizeMode = ResizeMode
                                        Select Case ResizeMode
                                            Case SM_ResizeMode.NoResize
                                                temporyHelperShape.LockAspectRatio = MsoTriState.msoFalse
                                            Case Else
                                                temporyHelperShape.LockAspectRatio = MsoTriState.msoTrue
                                        End Select

                                        ' Charts are resized with relative ScaleWidth and
                                        ' ScaleHeight factors, other shapes by setting Width or
                                        ' Height directly. With the aspect ratio locked, changing
                                        ' one side also changes the other. NoResize unlocks it
                                        ' first, so both sides are set on their own.
                                        If temporyHelperShape.HasChart Then
                                            Select Case ResizeMode
                                                Case SM_ResizeMode.NoResize
                                                    temporyHelperShape.ScaleWidth(currentWidth / width, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
                                                    temporyHelperShape.ScaleHeight(currentHeight / height, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
                                                Case SM_ResizeMode.ResizeHeight 'match width of Shape
                                                    temporyHelperShape.ScaleWidth(currentWidth / width, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
                                                Case SM_ResizeMode.ResizeWidth 'match height of Shape
                                                    temporyHelperShape.ScaleHeight(currentHeight / height, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
                                                Case SM_ResizeMode.ScaleToFit
                                                    'scaleToFit
                                                    If width / currentWidth > height / currentHeight Then
                                                        temporyHelperShape.ScaleWidth(currentWidth / width, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
                                                        'height changed
                                                        tempResizeMode = SM_ResizeMode.ResizeHeight
                                                    Else
                                                        temporyHelperShape.ScaleHeight(currentHeight / height, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
                                                        'width changed
                                                        tempResizeMode = SM_ResizeMode.ResizeWidth
                                                    End If
                                            End Select

                                        Else
                                            Select Case ResizeMode
                                                Case SM_ResizeMode.NoResize
                                                    temporyHelperShape.Width = currentWidth
                                                    temporyHelperShape.Height = currentHeight
                                                Case SM_ResizeMode.ResizeHeight
                                                    temporyHelperShape.Width = currentWidth
                                                Case SM_ResizeMode.ResizeWidth
                                                    temporyHelperShape.Height = currentHeight
                                                ' The same choice as for charts, written the other
                                                ' way round: with 2 < 1.33 false, the width is set
                                                ' to 200 and the height follows to 100. A helper
                                                ' that is taller relative to its box gets its height
                                                ' set instead.
                                                Case SM_ResizeMode.ScaleToFit
                                                    'scaleToFit
                                                    If width / currentWidth < height / currentHeight Then
                                                        'width smaller in relation to its box
                                                        temporyHelperShape.Height = currentHeight
                                                        'width changed
                                                        tempResizeMode = SM_ResizeMode.ResizeWidth
                                                    Else
                                                        'height smaller in relation to its box (or equal)
                                                        temporyHelperShape.Width = currentWidth
                                                        'height changed
                                                        tempResizeMode = SM_ResizeMode.ResizeHeight
                                                    End If
                                            End Select
                                        End If

                                        ' The font size is scaled by the change in the side that
                                        ' was set. A width going from 400 to 200 takes 12 pt text
                                        ' to 6 pt. The result, or 500 if reading the font fails,
                                        ' is passed to FitTextToExcelShape.
                                        If textOccurred Then 'increase readibility of the text in the shapes
                                            Dim finalFontHeight As Single
                                            Try
                                                Dim helperTextFrame As Excel.TextFrame2 = temporyHelperShape.TextFrame2
                                                Dim helperTextRange As TextRange2 = helperTextFrame.TextRange
                                                Dim helperFont As Font2 = helperTextRange.Font
                                                If tempResizeMode = SM_ResizeMode.ResizeHeight Then
                                                    'target difference is the change of width
                                                    finalFontHeight = temporyHelperShape.Width / width * helperFont.Size
                                                Else
                                                    'target difference is the change of height
                                                    finalFontHeight = temporyHelperShape.Height / height * helperFont.Size
                                                End If
                                                MarshalHelper.Release(helperTextFrame)
                                                MarshalHelper.Release(helperTextRange)
                                                MarshalHelper.Release(helperFont)
                                                helperTextFrame = Nothing
                                                helperTextRange = Nothing
                                                helperFont = Nothing
                                            Catch ex As Exception  'excel crashes if text is too large, so fall back to 500
                                                finalFontHeight = 500
                                            End Try
                                            FitTextToExcelShape(temporyHelperShape, finalFontHeight, log)
                                        End If

                                        ' The resized helper is copied as a picture and pasted
                                        ' onto the slide. It is taken as the new shape only when
                                        ' the helper reports success and the slide's shape count
                                        ' has grown. The original's formatting is then applied to
                                        ' it as in Filename mode.
                                        pasteSuccess = ClipBoardHelper.CopyPasteUntilSuccess(Sub() temporyHelperShape.CopyPicture(), Sub() shapeToCopyTo.Paste(), Function() shapeToCopyTo.Count, log, 200)
                                        ClipBoardHelper.ClearClipboard(log, 100)

                                        If shapeToCopyTo.Count > 0 Then
                                            If pasteSuccess AndAlso nrOfShapes < shapeToCopyTo.Count Then
                                                CopiedShape = shapeToCopyTo(shapeToCopyTo.Count)
                                                If Not IsNothing(CopiedShape) AndAlso Not IsNothing(Shape) Then
                                                    Shape.PickUp()
                                                    CopiedShape.Apply()
                                                End If
                                            End If
                                        End If
                                        Try
                                            ' The helper is always deleted so the scratch sheet is
                                            ' empty for the next Shape-mode call. If the delete
                                            ' fails, this is logged, and the next call's
                                            ' first-shape lookup could then pick up this leftover.
                                            temporyHelperShape.Delete()
                                        Catch ex As Exception
                                            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error deleting temp shape", ex,
                                                "Name", Name,
                                                "SourceAddress", SourceAddress,
                                                "ConditionAddress", ConditionAddress,
                                                "ExportMode", ExportMode,
                                                "ResizeMode", ResizeMode,
                                                "SourceValue", ShapeToCopy.Value(Type.Missing)
                                            ).Serialize, ex))

                                        End Try
                                    End If
                                Else
                                    ' When the named Excel shape is not found, a message is
                                    ' written into the original shape and logged. The COM and
                                    ' other exceptions caught below are dropped without logging,
                                    ' and the Finally releases the objects taken here.
                                    If Shape.HasTextFrame Then
                                        WriteTextToShape(
                                        "Shape """ + firstCellInShapeFile.Value(Type.Missing) + """ not found in Excel",
                                        Shape, Nothing, Nothing)
                                    End If
                                    log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryBase("Shape not found",
                                        "Name", Name,
                                        "SourceAddress", SourceAddress,
                                        "ConditionAddress", ConditionAddress,
                                        "ExportMode", ExportMode,
                                        "ResizeMode", ResizeMode,
                                        "SourceValue", ShapeToCopy.Value(Type.Missing)
                                    ).Serialize, Nothing))
                                End If
                            Catch comException As System.Runtime.InteropServices.COMException
                                'do nothing
                            Catch ex As Exception
                                'do nothing
                            Finally
                                MarshalHelper.Release(firstCellInShapeFile)
                                MarshalHelper.Release(temporyHelperShape)
                                MarshalHelper.Release(currentShape)
                                temporyHelperShape = Nothing
                                currentShape = Nothing
                                firstCellInShapeFile = Nothing
                            End Try
                        Case SM_ExportMode.ExcelChart
#Region "ExcelChart"
                            ' ExcelChart mode rebuilds an Excel chart as a native PowerPoint
                            ' chart. It adds a new chart, removes its default series, copies every
                            ' Excel series' data into the new chart's data sheet and wires it up.
                            ' It then applies a saved template of the Excel chart and carries over
                            ' data labels, sorting, empty-series and empty-category removal, axis
                            ' and chart titles, and the plot-area proportions.
                            Dim currentChart As Excel.Chart = Nothing
                            Dim cht As PowerPoint.Chart = Nothing
                            Dim application As Excel.Application = Nothing
                            Dim currentInspector As Excel.Window = Nothing
                            Dim currentWindows As Excel.Windows = Nothing
                            Dim currentApplication As Excel.Application = Nothing
                            Dim chartWorkbookHelp As Excel.Workbook = Nothing
                            Dim chartWorkSheetHelp As Excel.Sheets = Nothing
                            Dim chartWorksheetOnHelpWorkbook As Excel.Worksheet = Nothing
                            Dim chartWorkbookMode As ApplicationFunctions.ExcelProcessingMode = Nothing
                            Try
                                application = wb.Application
                                ' Interactive is switched on for the chart work and set
                                ' back to False in the Finally, which is retried there.
                                application.Interactive = True

                                ' The source address is read as a chart reference. If no chart is
                                ' found, the Else branch at the end of this block writes a "not
                                ' found" message into the original shape instead.
                                currentChart = RangeFunctions.GetChartFromString(wb, SourceAddress)
                                If Not IsNothing(currentChart) Then
                                    Dim currentChartArea As Excel.ChartArea = currentChart.ChartArea
                                    Dim ratioShowWidth As Double = currentWidth / currentChart.ChartArea.Width
                                    Dim ratioShowHeight As Double = currentHeight / currentChart.ChartArea.Height
                                    Dim currentTopStart As Double = currentChartArea.Top
                                    Dim currentLeftStart As Double = currentChartArea.Left

                                    Dim currentPresentation As PowerPoint.Application = CType(shapeToCopyTo.Application, PowerPoint.Application)

                                    Dim templateIsClone As Boolean = (currentChart.ChartType = CType(-4111, Excel.XlChartType))

                                    If templateIsClone Then
                                        ' The new chart takes the Excel chart's size, so the
                                        ' resize pass below keeps its proportions. A combination
                                        ' starts as clustered columns; each series gets its own
                                        ' type below. Creation is retried through
                                        ' ReTryUntilSuccess.
                                        If CopiedShape Is Nothing Then MiscFunctions.ReTryUntilSuccess(Sub() CopiedShape = shapeToCopyTo.AddChart(XlChartType.xlColumnClustered, currentLeft, currentTop, currentChartArea.Width, currentChartArea.Height), log, 100, 25)
                                    Else
                                        ' The new chart gets the Excel chart's type and its
                                        ' chart-area size at the original shape's position. Its
                                        ' proportions therefore match the source, and the resize
                                        ' pass after the switch scales it into the box. Creation
                                        ' is retried through ReTryUntilSuccess.
                                        If CopiedShape Is Nothing Then MiscFunctions.ReTryUntilSuccess(Sub() CopiedShape = shapeToCopyTo.AddChart(CType(currentChart.ChartType, XlChartType), currentLeft, currentTop, currentChartArea.Width, currentChartArea.Height), log, 100, 25)
                                    End If

                                    cht = CopiedShape.Chart
                                    Dim pptChartArea As PowerPoint.ChartArea = cht.ChartArea

                                    ' The default series of the new chart are removed by
                                    ' repeatedly deleting the first one. A series that refuses
                                    ' deletion raises undeletableCount, which ends the loop. With
                                    ' three default series of which one resists, the loop stops
                                    ' once one series is left.
                                    Dim fullSeries As PowerPoint.FullSeriesCollection = CType(cht.FullSeriesCollection(), PowerPoint.FullSeriesCollection)
                                    Dim undeletableCount As Integer = 0
                                    While fullSeries.Count - undeletableCount > 0
                                        Dim seriesObject As Object = fullSeries.Cast(Of Object)().ElementAtOrDefault(0)
                                        Try
                                            seriesObject.Delete()
                                        Catch ex As Exception
                                            undeletableCount += 1
                                        End Try
                                        MarshalHelper.Release(seriesObject)
                                        seriesObject = Nothing
                                    End While
                                    MarshalHelper.Release(fullSeries)
                                    fullSeries = Nothing

                                    ' Activation opens the new chart's data workbook. Its
                                    ' application's processing mode is saved and then disabled.
                                    ' The Finally of this block restores that mode, retrying if
                                    ' needed.
                                    Dim chartData As PowerPoint.ChartData = cht.ChartData
                                    chartData.Activate()
                                    chartWorkbookHelp = CType(chartData.Workbook, Excel.Workbook)
                                    currentApplication = chartWorkbookHelp.Application

                                    chartWorkbookMode = New ApplicationFunctions.ExcelProcessingMode(currentApplication)
                                    chartWorkbookMode.Disable()
                                    ' The data sheet is cleared and its window minimised, as in
                                    ' Chart mode.
                                    chartWorkSheetHelp = chartWorkbookHelp.Worksheets
                                    chartWorksheetOnHelpWorkbook = CType(chartWorkSheetHelp(1), Excel.Worksheet)
                                    WorksheetFunctions.ClearUsedrange(chartWorksheetOnHelpWorkbook)
                                    currentWindows = chartWorkbookHelp.Windows
                                    currentInspector = currentWindows(1)
                                    currentInspector.WindowState = Excel.XlWindowState.xlMinimized

                                    'Make sure that the series are explicitely plotted either by columns or by rows
                                    Dim primaryPlotByDirection As Excel.XlRowCol
                                    Dim secondaryPlotByDirection As Excel.XlRowCol
                                    Try
                                        ' The plot direction is worked out for each axis group. A
                                        ' failure leaves the enum's default value of 0. The
                                        ' chart-wide PlotBy is only set when the primary direction
                                        ' is not 0.
                                        primaryPlotByDirection = ChartHelper.ChartPlotByForAxis(currentChart, Excel.XlAxisGroup.xlPrimary, wb)
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        secondaryPlotByDirection = ChartHelper.ChartPlotByForAxis(currentChart, Excel.XlAxisGroup.xlSecondary, wb)
                                    Catch ex As Exception
                                    End Try

                                    Dim axisGroups As Excel.XlAxisGroup()
                                    If ChartHelper.ChartHasSecondaryAxis(currentChart) Then
                                        axisGroups = {Excel.XlAxisGroup.xlPrimary, Excel.XlAxisGroup.xlSecondary}
                                    Else
                                        axisGroups = {Excel.XlAxisGroup.xlPrimary}
                                    End If
                                    ' Arrays here are indexed by axis group minus one: xlPrimary
                                    ' is 1 and xlSecondary is 2, so index 0 holds the primary
                                    ' group and index 1 the secondary group.
                                    Dim plotByDirections As Excel.XlRowCol() = {primaryPlotByDirection, secondaryPlotByDirection}

                                    MiscFunctions.ReTryUntilSuccess(Sub() If plotByDirections(0) <> 0 Then cht.PlotBy = plotByDirections(0), log, 0, 10)

                                    ' For a group that plots by columns, the row and column sort
                                    ' settings are swapped, both key and direction, so the sort
                                    ' code below works on the right dimension. The swap writes
                                    ' into the object's own settings, so they stay swapped after
                                    ' this call.
                                    For Each swapGr As XlAxisGroup In axisGroups
                                        If plotByDirections(CInt(swapGr) - 1) = Excel.XlRowCol.xlColumns Then
                                            MiscFunctions.Swap(Of String)(SortChartSeriesColumns(CInt(swapGr) - 1), SortChartSeriesRows(CInt(swapGr) - 1))
                                            MiscFunctions.Swap(Of Excel.XlSortOrder)(SortChartSeriesColumnsDirection(CInt(swapGr) - 1), SortChartSeriesRowsDirection(CInt(swapGr) - 1))
                                        End If
                                    Next

                                    ' Per axis group, rangeData1 collects the label ranges that
                                    ' sit in a left column (series names when plotting by rows,
                                    ' categories when plotting by columns). rangeData2 collects
                                    ' the top-row labels, and rangeData3 the values. unionVals and
                                    ' unionCats record that such a label column or row exists,
                                    ' which later shifts sort keys by one.
                                    Dim rangeData1 As Excel.Range() = New Excel.Range(1) {}
                                    Dim rangeData2 As Excel.Range() = New Excel.Range(1) {}
                                    Dim rangeData3 As Excel.Range() = New Excel.Range(1) {}
                                    Dim unionCats As Boolean() = New Boolean() {False, False}
                                    Dim unionVals As Boolean() = New Boolean() {False, False}
                                    Dim cats1 As List(Of String)() = {New List(Of String), New List(Of String)}
                                    Dim vals1 As List(Of String)() = {New List(Of String), New List(Of String)}
                                    Dim cats2 As List(Of String)() = {New List(Of String), New List(Of String)}
                                    Dim xlOrder As Excel.XlSortOrder()
                                    xlOrder =
                                        New Excel.XlSortOrder(CInt(CType(currentChart, Excel._Chart).FullSeriesCollection().count - 1)) {}
                                    ' Every Excel series is visited, filtered ones included,
                                    ' because FullSeriesCollection is used. Series of type 118 are
                                    ' skipped. serPPT is set to Nothing at the end of each pass,
                                    ' and VB does not reset a Dim without an initializer inside a
                                    ' loop, so for a skipped series the label loop sees Nothing
                                    ' and does nothing.
                                    For Each serie As Excel.Series In CType(currentChart, Excel._Chart).FullSeriesCollection()
                                        Dim objSerie As PowerPoint.FullSeriesCollection =
                                            CType(cht.FullSeriesCollection(), PowerPoint.FullSeriesCollection)
                                        Dim serPPT As PowerPoint.Series
                                        If serie.ChartType <> CType(118, Excel.XlChartType) Then
                                            ' The SERIES formula's arguments are cut out between
                                            ' the first "(" and the final ")" and split on commas.
                                            ' For =SERIES(S!$B$1,S!$A$2:$A$5,S!$B$2:$B$5,1) part 0
                                            ' is the name, part 1 the categories, part 2 the
                                            ' values and part 3 the plot order. A fifth part, when
                                            ' present, holds the bubble sizes.
                                            Dim resultChartRange As String =
                                            serie.Formula.Substring(serie.Formula.IndexOf("(") + 1,
                                                                    serie.Formula.Length -
                                                                    serie.Formula.IndexOf("(") - 2)
                                            Dim resultChartRangeSplit As String() = resultChartRange.Split(","c)

                                            Dim dataFromChartRange1 As Excel.Range = Nothing
                                            Dim dataFromChartRange3 As Excel.Range = Nothing
                                            Dim dataFromChartRange2 As Excel.Range = Nothing
                                            Dim dataFromChartRange4 As Excel.Range = Nothing

                                            ' Each referenced address is passed to
                                            ' WriteChartDataToSheetAndGetRange together with the
                                            ' chart's data sheet. The returned ranges are what the
                                            ' new PowerPoint series will reference. The plot-order
                                            ' argument is not written.
                                            Dim seriesNameRange As Excel.Range =
                                                WriteChartDataToSheetAndGetRange(wb,
                                                                                 chartWorksheetOnHelpWorkbook,
                                                                                 resultChartRangeSplit(0),
                                                                                 log)
                                            Dim seriesCategoryRange As Excel.Range =
                                                WriteChartDataToSheetAndGetRange(wb,
                                                                                 chartWorksheetOnHelpWorkbook,
                                                                                 resultChartRangeSplit(1),
                                                                                 log)
                                            dataFromChartRange3 =
                                                WriteChartDataToSheetAndGetRange(wb,
                                                                                 chartWorksheetOnHelpWorkbook,
                                                                                 resultChartRangeSplit(2),
                                                                                 log)

                                            Dim numberOfAddresses As Integer = resultChartRangeSplit.Length
                                            If resultChartRangeSplit.Length > 4 Then
                                                dataFromChartRange4 =
                                                    WriteChartDataToSheetAndGetRange(wb,
                                                                                     chartWorksheetOnHelpWorkbook,
                                                                                     resultChartRangeSplit(4),
                                                                                     log)
                                            End If
                                            Try
                                                ' When the Excel series has fewer points than its
                                                ' category range has cells, the category, value and
                                                ' bubble ranges are cut to that many cells along
                                                ' their longer side. Ten category rows and six
                                                ' points keep the first six rows.
                                                If serie.Points.count < seriesCategoryRange.Count Then
                                                    Dim maxLength As Integer = serie.Points.count
                                                    If seriesCategoryRange.Rows.Count > seriesCategoryRange.Columns.Count Then
                                                        seriesCategoryRange = seriesCategoryRange.Rows(1).resize(maxLength)
                                                        dataFromChartRange3 = dataFromChartRange3.Rows(1).resize(maxLength)
                                                        If resultChartRangeSplit.Length > 4 Then
                                                            dataFromChartRange4 = dataFromChartRange4.Rows(1).resize(maxLength)
                                                        End If

                                                    Else
                                                        seriesCategoryRange = seriesCategoryRange.Columns(1).resize(1, maxLength)
                                                        dataFromChartRange3 = dataFromChartRange3.Columns(1).resize(1, maxLength)
                                                        If resultChartRangeSplit.Length > 4 Then
                                                            dataFromChartRange4 = dataFromChartRange4.Columns(1).resize(1, maxLength)
                                                        End If
                                                    End If
                                                End If
                                            Catch comException As System.Runtime.InteropServices.COMException
                                                log.Log(New LogEntry(
                                                                    LoggingEventType.Exception,
                                                                    New JSONLogEntryException(
                                                                        "Error adapting chart range", comException,
                                                                        "Name", Name,
                                                                        "SourceAddress", SourceAddress,
                                                                        "ConditionAddress", ConditionAddress,
                                                                        "ExportMode", ExportMode,
                                                                        "ResizeMode", ResizeMode
                                                                    ).Serialize, comException))
                                            Catch ex As Exception
                                                log.Log(New LogEntry(
                                                                    LoggingEventType.Exception,
                                                                    New JSONLogEntryException(
                                                                        "Error adapting chart range", ex,
                                                                        "Name", Name,
                                                                        "SourceAddress", SourceAddress,
                                                                        "ConditionAddress", ConditionAddress,
                                                                        "ExportMode", ExportMode,
                                                                        "ResizeMode", ResizeMode
                                                                    ).Serialize, ex))
                                            End Try

                                            ' The name range is placed according to the plot
                                            ' direction. Plotting by rows puts it in the left
                                            ' label column (range 1); plotting by columns puts it
                                            ' in the top label row (range 2). Category ranges are
                                            ' placed the opposite way in the next block.
                                            If Not IsNothing(seriesNameRange) Then
                                                Select Case plotByDirections(CInt(serie.AxisGroup) - 1)
                                                    Case Excel.XlRowCol.xlRows
                                                        unionVals(CInt(serie.AxisGroup) - 1) = True
                                                        dataFromChartRange1 = seriesNameRange
                                                    Case Excel.XlRowCol.xlColumns
                                                        unionCats(CInt(serie.AxisGroup) - 1) = True
                                                        dataFromChartRange2 = seriesNameRange
                                                    Case Else
                                                        Console.WriteLine()
                                                End Select
                                            End If

                                            If Not IsNothing(seriesCategoryRange) Then
                                                Select Case plotByDirections(CInt(serie.AxisGroup) - 1)
                                                    Case Excel.XlRowCol.xlRows
                                                        unionCats(CInt(serie.AxisGroup) - 1) = True
                                                        dataFromChartRange2 = seriesCategoryRange
                                                    Case Excel.XlRowCol.xlColumns
                                                        unionVals(CInt(serie.AxisGroup) - 1) = True
                                                        dataFromChartRange1 = seriesCategoryRange
                                                    Case Else
                                                        Console.WriteLine()
                                                End Select
                                            End If

                                            If Not IsNothing(dataFromChartRange3) Then
                                                cats1(CInt(serie.AxisGroup) - 1).Add(
                                                    dataFromChartRange3.Address(, , Excel.XlReferenceStyle.xlA1))
                                            Else
                                                cats1(CInt(serie.AxisGroup) - 1).Add(Nothing)
                                            End If

                                            If Not IsNothing(dataFromChartRange2) Then
                                                vals1(CInt(serie.AxisGroup) - 1).Add(
                                                    dataFromChartRange2.Address(, , Excel.XlReferenceStyle.xlA1))
                                            Else
                                                vals1(CInt(serie.AxisGroup) - 1).Add(Nothing)
                                            End If

                                            If Not IsNothing(dataFromChartRange1) Then
                                                cats2(CInt(serie.AxisGroup) - 1).Add(
                                                    dataFromChartRange1.Address(, , Excel.XlReferenceStyle.xlA1))
                                            Else
                                                cats2(CInt(serie.AxisGroup) - 1).Add(Nothing)
                                            End If

                                            ' The ranges of all series in a group are merged with
                                            ' CombineRanges into one label column, one label row
                                            ' and one value block. Sorting and category filtering
                                            ' later work on that combined block.
                                            If Not IsNothing(dataFromChartRange1) Then
                                                If IsNothing(rangeData1(CInt(serie.AxisGroup) - 1)) Then
                                                    rangeData1(CInt(serie.AxisGroup) - 1) = dataFromChartRange1
                                                Else
                                                    rangeData1(CInt(serie.AxisGroup) - 1) =
                                                    RangeFunctions.CombineRanges(
                                                        rangeData1(CInt(serie.AxisGroup) - 1),
                                                        dataFromChartRange1)
                                                End If
                                            End If

                                            If Not IsNothing(dataFromChartRange2) Then
                                                If IsNothing(rangeData2(CInt(serie.AxisGroup) - 1)) Then
                                                    rangeData2(CInt(serie.AxisGroup) - 1) = dataFromChartRange2
                                                Else
                                                    rangeData2(CInt(serie.AxisGroup) - 1) =
                                                    RangeFunctions.CombineRanges(
                                                        rangeData2(CInt(serie.AxisGroup) - 1),
                                                        dataFromChartRange2)
                                                End If
                                            End If

                                            If Not IsNothing(dataFromChartRange3) Then
                                                If IsNothing(rangeData3(CInt(serie.AxisGroup) - 1)) Then
                                                    rangeData3(CInt(serie.AxisGroup) - 1) = dataFromChartRange3
                                                Else
                                                    rangeData3(CInt(serie.AxisGroup) - 1) =
                                                    RangeFunctions.CombineRanges(
                                                        rangeData3(CInt(serie.AxisGroup) - 1),
                                                        dataFromChartRange3)
                                                End If
                                            End If

                                            ' Each processed Excel series gets a new PowerPoint
                                            ' series on the same axis group. When the chart was
                                            ' created as clustered columns for a type -4111
                                            ' source, the series also takes its own chart type
                                            ' from the Excel series.
                                            serPPT = CType(cht.SeriesCollection().NewSeries(), PowerPoint.Series)

                                            If templateIsClone Then
                                                serPPT.ChartType = CType(serie.ChartType, XlChartType)
                                            End If
                                            serPPT.Values =
                                            "'" & dataFromChartRange3.Worksheet.Name & "'!" &
                                            dataFromChartRange3.Address(, , Excel.XlReferenceStyle.xlA1)
                                            If Not IsNothing(dataFromChartRange4) Then
                                                serPPT.BubbleSizes =
                                                    "'" & dataFromChartRange4.Worksheet.Name & "'!" &
                                                    dataFromChartRange4.Address(, , Excel.XlReferenceStyle.xlA1)
                                            End If
                                            ' Plotting by rows takes categories from the top label
                                            ' row and the name from the left label column.
                                            ' Plotting by columns takes the reverse. A missing
                                            ' label range leaves that property at its default.
                                            Select Case plotByDirections(CInt(serie.AxisGroup) - 1)
                                                Case Excel.XlRowCol.xlRows
                                                    If Not IsNothing(dataFromChartRange2) Then
                                                        serPPT.XValues =
                                                            "'" & dataFromChartRange2.Worksheet.Name & "'!" &
                                                            dataFromChartRange2.Address(, , Excel.XlReferenceStyle.xlA1)
                                                    End If
                                                    If Not IsNothing(dataFromChartRange1) Then
                                                        serPPT.Name =
                                                            "='" & dataFromChartRange1.Worksheet.Name &
                                                            "'!" &
                                                            dataFromChartRange1.Address(, , Excel.XlReferenceStyle.xlA1)
                                                    End If
                                                Case Excel.XlRowCol.xlColumns
                                                    If Not IsNothing(dataFromChartRange1) Then
                                                        serPPT.XValues =
                                                            "='" & dataFromChartRange1.Worksheet.Name & "'!" &
                                                            dataFromChartRange1.Address(, , Excel.XlReferenceStyle.xlA1)
                                                    End If
                                                    If Not IsNothing(dataFromChartRange2) Then
                                                        serPPT.Name =
                                                            "='" &
                                                            dataFromChartRange2.Worksheet.Name & "'!" &
                                                            dataFromChartRange2.Address(, , Excel.XlReferenceStyle.xlA1)
                                                    End If
                                            End Select

                                            serPPT.AxisGroup = CType(serie.AxisGroup, PowerPoint.XlAxisGroup)

                                        End If

                                        ' Points that carry a data label in Excel get a value
                                        ' label here. The label captions are copied later, after
                                        ' the template is applied.
                                        For k = 1 To CInt(serie.Points.count)
                                            If Not IsNothing(serPPT) AndAlso CType(serie.Points(k), Excel.Point).HasDataLabel Then
                                                CType(serPPT.Points(k), PowerPoint.Point).ApplyDataLabels(PowerPoint.XlDataLabelsType.xlDataLabelsShowValue)
                                            End If
                                        Next
                                        MarshalHelper.Release(serPPT)
                                        serPPT = Nothing
                                    Next
                                    ReplaceErrCodesWithErr(chartWorksheetOnHelpWorkbook.UsedRange, log)
                                    If currentChart.HasTitle AndAlso Not cht.HasTitle Then
                                        cht.HasTitle = True
                                    Else
                                        cht.HasTitle = False
                                    End If

                                    ' The Excel chart's look is carried over by saving it as a
                                    ' chart template in a temporary file and applying that file to
                                    ' the new chart. Errors are logged, and the temporary file is
                                    ' deleted either way, with delete errors ignored.
                                    Dim tempLocation As String = Path.GetTempFileName()
                                    Try
                                        currentChart.SaveChartTemplate(tempLocation)
                                        cht.ApplyChartTemplate(tempLocation)
                                    Catch comException As System.Runtime.InteropServices.COMException
                                        log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error saving the chart template", comException,
                                            "Name", Name,
                                            "SourceAddress", SourceAddress,
                                            "ConditionAddress", ConditionAddress,
                                            "ExportMode", ExportMode,
                                            "ResizeMode", ResizeMode
                                        ).Serialize, comException))
                                    Catch ex As Exception
                                        log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error saving the chart template", ex,
                                            "Name", Name,
                                            "SourceAddress", SourceAddress,
                                            "ConditionAddress", ConditionAddress,
                                            "ExportMode", ExportMode,
                                            "ResizeMode", ResizeMode
                                        ).Serialize, ex))
                                    Finally
                                        Try
                                            File.Delete(tempLocation)
                                        Catch ex As Exception
                                            'do nothing
                                        End Try
                                    End Try

                                    ' After the template, each series gets its chart type and axis
                                    ' group set again from the Excel series with the same index.
                                    ' Its filtered state is copied except for pivot charts. When
                                    ' that state cannot be read, a warning is logged and the
                                    ' series stays visible.
                                    For serieIdx As Integer = CInt(CType(currentChart, Excel._Chart).FullSeriesCollection().count) To 1 Step -1
                                        Dim pptSer As PowerPoint.Series = CType(cht.FullSeriesCollection(serieIdx), PowerPoint.Series)
                                        Dim xlSer As Excel.Series =
                                            CType(CType(currentChart, Excel._Chart).FullSeriesCollection(serieIdx), Excel.Series)
                                        pptSer.ChartType = CType(xlSer.ChartType, XlChartType)
                                        pptSer.AxisGroup = CType(xlSer.AxisGroup, PowerPoint.XlAxisGroup)
                                        If Not currentChart.HasPivotFields Then
                                            Try
                                                pptSer.IsFiltered = CBool(xlSer.IsFiltered)
                                            Catch ex As Exception
                                                log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("It could not be determined whether the series was filtered. It will not be filtered in PowerPoint. Check if this makes sense", ex,
                                                    "Name", xlSer.Name,
                                                    "SourceAddress", SourceAddress
                                                ).Serialize, ex))
                                            End Try
                                        End If

                                    Next

                                    ' Data label captions are copied point by point after the
                                    ' template was applied, so that label text set in Excel,
                                    ' including custom captions, ends up on the matching
                                    ' PowerPoint point.
                                    For j As Integer = 1 To CInt(CType(currentChart, Excel._Chart).FullSeriesCollection().count)
                                        Dim pptSer As PowerPoint.Series = CType(cht.FullSeriesCollection(j), PowerPoint.Series)
                                        Dim xlSer As Excel.Series =
                                            CType(CType(currentChart, Excel._Chart).FullSeriesCollection(j), Excel.Series)

                                        For k As Integer = 1 To CInt(xlSer.Points.count)
                                            Dim xlPoint As Excel.Point = CType(xlSer.Points(k), Excel.Point)
                                            If xlPoint.HasDataLabel Then
                                                CType(pptSer.Points(k), PowerPoint.Point).DataLabel.Caption =
                                                    xlPoint.DataLabel.Caption
                                            End If
                                        Next

                                    Next

                                    Dim seriesSorted As Integer() = Nothing
                                    For Each primGr As XlAxisGroup In axisGroups

                                        Try
                                            ' The row sort key is shifted by one when a left label
                                            ' column exists, so a key of "2" sorts on column 3 of
                                            ' the combined block. The order indices are taken
                                            ' before the sort, so the data labels can be moved to
                                            ' follow the reordered series or categories.
                                            If Not String.IsNullOrEmpty(SortChartSeriesRows(CInt(primGr) - 1)) Then
                                                Select Case plotByDirections(CInt(primGr) - 1)
                                                    Case Excel.XlRowCol.xlRows
                                                        Dim tempRange As Excel.Range =
                                                        RangeFunctions.CombineRanges(rangeData1(CInt(primGr) - 1),
                                                                                     rangeData3(CInt(primGr) - 1))
                                                        seriesSorted = RangeFunctions.GetOrderIndicesFromRange(
                                                            tempRange.Columns(CInt(SortChartSeriesRows(CInt(primGr) - 1)) +
                                                                              IIf(unionVals(CInt(primGr) - 1), 1, 0)),
                                                            SortChartSeriesRowsDirection(CInt(primGr) - 1))

                                                        ' xlSortColumns reorders the rows of the block top
                                                        ' to bottom. With plotting by rows those rows are
                                                        ' series, so labels move between series. With
                                                        ' plotting by columns they are categories, so labels
                                                        ' move within each series.
                                                        tempRange.Sort(Key1:=
                                                                   tempRange.Columns(
                                                                       CInt(SortChartSeriesRows(CInt(primGr) - 1)) +
                                                                       IIf(unionVals(CInt(primGr) - 1), 1, 0)),
                                                                   Order1:=SortChartSeriesRowsDirection(CInt(primGr) - 1),
                                                                   Orientation:=Excel.XlSortOrientation.xlSortColumns)
                                                        SwapDataLabelsBetweenSeries(cht, seriesSorted,
                                                                                   CType(primGr, Excel.XlAxisGroup))
                                                    Case Excel.XlRowCol.xlColumns
                                                        Dim tempRange As Excel.Range =
                                                            RangeFunctions.CombineRanges(rangeData1(CInt(primGr) - 1),
                                                                                         rangeData3(CInt(primGr) - 1))
                                                        seriesSorted = RangeFunctions.GetOrderIndicesFromRange(
                                                            tempRange.Columns(CInt(SortChartSeriesRows(CInt(primGr) - 1)) +
                                                                           IIf(unionVals(CInt(primGr) - 1), 1, 0)),
                                                            SortChartSeriesRowsDirection(CInt(primGr) - 1))
                                                        tempRange.Sort(Key1:=
                                                                   tempRange.Columns(
                                                                       CInt(SortChartSeriesRows(CInt(primGr) - 1)) +
                                                                       IIf(unionVals(CInt(primGr) - 1), 1, 0)),
                                                                   Order1:=SortChartSeriesRowsDirection(CInt(primGr) - 1),
                                                                   Orientation:=Excel.XlSortOrientation.xlSortColumns)
                                                        SwapDataLabelsWithinSeries(cht, seriesSorted,
                                                                                  CType(primGr, Excel.XlAxisGroup))
                                                End Select

                                            End If
                                        Catch ex As System.Runtime.InteropServices.COMException
                                            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error sorting the chart values", ex,
                                                "Name", Name,
                                                "SourceAddress", SourceAddress,
                                                "ConditionAddress", ConditionAddress,
                                                "ExportMode", ExportMode,
                                                "ResizeMode", ResizeMode
                                            ).Serialize, ex))
                                        Catch ex As Exception
                                            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error sorting the chart values", ex,
                                                "Name", Name,
                                                "SourceAddress", SourceAddress,
                                                "ConditionAddress", ConditionAddress,
                                                "ExportMode", ExportMode,
                                                "ResizeMode", ResizeMode
                                            ).Serialize, ex))

                                        End Try
                                    Next
                                    For Each secGr As XlAxisGroup In axisGroups
                                        Try
                                            If Not String.IsNullOrEmpty(SortChartSeriesColumns(CInt(secGr) - 1)) Then
                                                If Not IsNothing(seriesSorted) Then
                                                    ' If the first pass sorted, the column key is
                                                    ' converted to its new position:
                                                    ' IndexOf(seriesSorted, key - 1) + 1, with
                                                    ' seriesSorted read as zero-based original positions
                                                    ' in their new order. For seriesSorted {2, 0, 1} a
                                                    ' key of "1" becomes "2". The result is written back
                                                    ' into the setting.
                                                    SortChartSeriesColumns(CInt(secGr) - 1) =
                                                        CType(
                                                            Array.IndexOf(seriesSorted,
                                                                          CInt(SortChartSeriesColumns(CInt(secGr) - 1)) -
                                                                          1) + 1, String)
                                                End If
                                                Select Case plotByDirections(CInt(secGr) - 1)
                                                    Case Excel.XlRowCol.xlRows
                                                        Dim tempRange As Excel.Range =
                                                            RangeFunctions.CombineRanges(rangeData2(CInt(secGr) - 1),
                                                                                         rangeData3(CInt(secGr) - 1))
                                                        seriesSorted = RangeFunctions.GetOrderIndicesFromRange(
                                                            tempRange.Rows(CInt(SortChartSeriesColumns(CInt(secGr) - 1)) +
                                                                           IIf(unionCats(CInt(secGr) - 1), 1, 0)),
                                                            SortChartSeriesColumnsDirection(CInt(secGr) - 1))
                                                        ' xlSortRows reorders the columns of the block left
                                                        ' to right using a key row. The key row is shifted
                                                        ' by one when a top label row exists.
                                                        tempRange.Sort(Key1:=
                                                                   tempRange.Rows(
                                                                       CInt(SortChartSeriesColumns(CInt(secGr) - 1)) +
                                                                       IIf(unionCats(CInt(secGr) - 1), 1, 0)),
                                                                   Order1:=SortChartSeriesColumnsDirection(CInt(secGr) - 1),
                                                                   Orientation:=Excel.XlSortOrientation.xlSortRows)
                                                        SwapDataLabelsWithinSeries(cht, seriesSorted,
                                                                                  CType(secGr, Excel.XlAxisGroup))
                                                    Case Excel.XlRowCol.xlColumns
                                                        Dim tempRange As Excel.Range =
                                                            RangeFunctions.CombineRanges(rangeData2(CInt(secGr) - 1),
                                                                                         rangeData3(CInt(secGr) - 1))
                                                        seriesSorted = RangeFunctions.GetOrderIndicesFromRange(
                                                            tempRange.Rows(CInt(SortChartSeriesColumns(CInt(secGr) - 1)) +
                                                                           IIf(unionCats(CInt(secGr) - 1), 1, 0)),
                                                            SortChartSeriesColumnsDirection(CInt(secGr) - 1))

                                                        tempRange.Sort(Key1:=
                                                                   tempRange.Rows(
                                                                       CInt(SortChartSeriesColumns(CInt(secGr) - 1)) +
                                                                       IIf(unionCats(CInt(secGr) - 1), 1, 0)),
                                                                   Order1:=SortChartSeriesColumnsDirection(CInt(secGr) - 1),
                                                                   Orientation:=Excel.XlSortOrientation.xlSortRows)
                                                        SwapDataLabelsBetweenSeries(cht, seriesSorted,
                                                                                   CType(secGr, Excel.XlAxisGroup))

                                                End Select
                                            End If
                                        Catch ex As System.Runtime.InteropServices.COMException
                                            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error sorting the chart categories", ex,
                                                "Name", Name,
                                                "SourceAddress", SourceAddress,
                                                "ConditionAddress", ConditionAddress,
                                                "ExportMode", ExportMode,
                                                "ResizeMode", ResizeMode
                                            ).Serialize, ex))
                                        Catch ex As Exception
                                            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error sorting the chart categories", ex,
                                                "Name", Name,
                                                "SourceAddress", SourceAddress,
                                                "ConditionAddress", ConditionAddress,
                                                "ExportMode", ExportMode,
                                                "ResizeMode", ResizeMode
                                            ).Serialize, ex))
                                        End Try
                                    Next

                                    For Each secGr As XlAxisGroup In axisGroups
                                        Try
                                            ' Series of the group are walked from the last to the
                                            ' first, so a deletion does not shift series still to
                                            ' be checked. A series is deleted when
                                            ' GetChartRangesForSeries gives it an empty
                                            ' localRange1.
                                            If IfChartRemoveEmptyRows(CInt(secGr) - 1) Then

                                                For serieIdx As Integer = CInt(cht.FullSeriesCollection().count) To 1 Step -1
                                                    Dim serie As PowerPoint.Series = CType(cht.FullSeriesCollection(serieIdx), PowerPoint.Series)
                                                    If CInt(serie.AxisGroup) = CInt(secGr) Then
                                                        Dim localRange0 As Excel.Range = Nothing
                                                        Dim localRange1 As Excel.Range = Nothing
                                                        Dim localRange2 As Excel.Range = Nothing
                                                        ChartHelper.GetChartRangesForSeries(
                                                            serie, CType(chartWorksheetOnHelpWorkbook.Parent, Excel.Workbook), localRange0, localRange1, localRange2)
                                                        If RangeFunctions.RangeIsEmpty(localRange1) Then
                                                            serie.Delete()
                                                        End If
                                                        MarshalHelper.Release(localRange1)
                                                        localRange1 = Nothing
                                                        MarshalHelper.Release(localRange2)
                                                        localRange2 = Nothing
                                                    End If
                                                Next
                                            End If
                                        Catch ex As System.Runtime.InteropServices.COMException
                                            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error removing empty chart values", ex,
                                                "Name", Name,
                                                "SourceAddress", SourceAddress,
                                                "ConditionAddress", ConditionAddress,
                                                "ExportMode", ExportMode,
                                                "ResizeMode", ResizeMode
                                            ).Serialize, ex))
                                        Catch ex As Exception
                                            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error removing empty chart values", ex,
                                                "Name", Name,
                                                "SourceAddress", SourceAddress,
                                                "ConditionAddress", ConditionAddress,
                                                "ExportMode", ExportMode,
                                                "ResizeMode", ResizeMode
                                            ).Serialize, ex))
                                        End Try
                                    Next

                                    Try
                                        ' Each axis title is copied in its own Try. An axis that
                                        ' does not exist on one side, or a series axis on a 2-D
                                        ' chart, then only skips that one title and drops the
                                        ' error silently.
                                        If CType(currentChart, Excel._Chart).HasAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary) _
                                            AndAlso CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).hastitle Then
                                            cht.Axes(PowerPoint.XlAxisType.xlValue, PowerPoint.XlAxisGroup.xlPrimary).axistitle.caption =
                                                CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).axistitle.caption
                                        End If
                                    Catch ex2 As System.Runtime.InteropServices.COMException
                                    Catch ex2 As Exception
                                    End Try
                                    Try
                                        If CType(currentChart, Excel._Chart).HasAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary) _
                                            AndAlso CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary).hastitle Then
                                            cht.Axes(PowerPoint.XlAxisType.xlValue, PowerPoint.XlAxisGroup.xlSecondary).axistitle.caption =
                                                CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary).axistitle.caption
                                        End If
                                    Catch ex2 As System.Runtime.InteropServices.COMException
                                    Catch ex2 As Exception
                                    End Try
                                    Try
                                        If CType(currentChart, Excel._Chart).HasAxis(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary) _
                                            AndAlso CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).hastitle Then
                                            cht.Axes(PowerPoint.XlAxisType.xlCategory, PowerPoint.XlAxisGroup.xlPrimary).axistitle.caption =
                                                CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).axistitle.caption
                                        End If
                                    Catch ex2 As System.Runtime.InteropServices.COMException
                                    Catch ex2 As Exception
                                    End Try
                                    Try
                                        If CType(currentChart, Excel._Chart).HasAxis(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary) _
                                            AndAlso CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary).hastitle Then
                                            cht.Axes(PowerPoint.XlAxisType.xlCategory, PowerPoint.XlAxisGroup.xlSecondary).axistitle.caption =
                                                CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary).axistitle.caption
                                        End If
                                    Catch ex2 As System.Runtime.InteropServices.COMException
                                    Catch ex2 As Exception
                                    End Try

                                    Try
                                        If CType(currentChart, Excel._Chart).HasAxis(Excel.XlAxisType.xlSeriesAxis, Excel.XlAxisGroup.xlPrimary) _
                                            AndAlso CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlSeriesAxis, Excel.XlAxisGroup.xlPrimary).hastitle Then
                                            cht.Axes(PowerPoint.XlAxisType.xlSeriesAxis, PowerPoint.XlAxisGroup.xlPrimary).axistitle.caption =
                                                CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlSeriesAxis, Excel.XlAxisGroup.xlPrimary).axistitle.caption
                                        End If
                                    Catch ex2 As System.Runtime.InteropServices.COMException
                                    Catch ex2 As Exception
                                    End Try
                                    Try
                                        If CType(currentChart, Excel._Chart).HasAxis(Excel.XlAxisType.xlSeriesAxis, Excel.XlAxisGroup.xlSecondary) _
                                            AndAlso CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlSeriesAxis, Excel.XlAxisGroup.xlSecondary).hastitle Then
                                            cht.Axes(PowerPoint.XlAxisType.xlSeriesAxis, PowerPoint.XlAxisGroup.xlSecondary).axistitle.caption =
                                                CType(currentChart, Excel._Chart).Axes(Excel.XlAxisType.xlSeriesAxis, Excel.XlAxisGroup.xlSecondary).axistitle.caption
                                        End If
                                    Catch ex2 As System.Runtime.InteropServices.COMException
                                    Catch ex2 As Exception
                                    End Try
                                    ' The chart title text is copied as a whole first; the loop
                                    ' below then adjusts individual characters.
                                    If currentChart.HasTitle Then
                                        cht.HasTitle = True
                                        cht.ChartTitle.Caption = currentChart.ChartTitle.Text
                                        Try
                                            Dim currentOriginalTitle As Excel.Font = currentChart.ChartTitle.Font
                                            ' Each character of the title is compared with the
                                            ' whole-title font, and only properties that differ
                                            ' are set, so bold, coloured or resized runs inside
                                            ' the title carry over. ChartTitle.Characters(i, 1)
                                            ' addresses a single character.
                                            For charIndex As Integer = 1 To CType(currentChart.ChartTitle.Text, String).Length
                                                Dim currentOriginalFont As Excel.Font = CType(currentChart.ChartTitle.Characters(charIndex, 1).Font, Excel.Font)
                                                Dim currentPresentationFont As PowerPoint.ChartFont = CType(cht.ChartTitle.Characters(charIndex, 1).Font, PowerPoint.ChartFont)
                                                If currentOriginalFont.Name <> Nothing And currentOriginalFont.Name <> currentOriginalTitle.Name Then currentPresentationFont.Name = currentOriginalFont.Name
                                                If currentOriginalFont.Size <> currentOriginalTitle.Size Then currentPresentationFont.Size = currentOriginalFont.Size
                                                If currentOriginalFont.Bold <> currentOriginalTitle.Bold Then currentPresentationFont.Bold = currentOriginalFont.Bold
                                                If currentOriginalFont.Italic <> currentOriginalTitle.Italic Then currentPresentationFont.Italic = currentOriginalFont.Italic
                                                ' Excel stores underline as a style, PowerPoint here
                                                ' as a flag. Any style other than none becomes True.
                                                If currentOriginalFont.Underline <> currentOriginalTitle.Underline Then currentPresentationFont.Underline = (currentOriginalFont.Underline <> Excel.XlUnderlineStyle.xlUnderlineStyleNone)
                                                If currentOriginalFont.Superscript <> currentOriginalTitle.Superscript Then currentPresentationFont.Superscript = currentOriginalFont.Superscript
                                                If currentOriginalFont.Subscript <> currentOriginalTitle.Subscript Then currentPresentationFont.Subscript = currentOriginalFont.Subscript
                                                If currentOriginalFont.Strikethrough <> currentOriginalTitle.Strikethrough Then currentPresentationFont.Strikethrough = currentOriginalFont.Strikethrough
                                                If currentOriginalFont.Color <> currentOriginalTitle.Color Then currentPresentationFont.Color = currentOriginalFont.Color
                                                If currentOriginalFont.Shadow <> currentOriginalTitle.Shadow Then currentPresentationFont.Shadow = currentOriginalFont.Shadow
                                            Next
                                        Catch comException As System.Runtime.InteropServices.COMException
                                            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error setting shape character format", comException,
                                                "Name", Name,
                                                "SourceAddress", SourceAddress,
                                                "ConditionAddress", ConditionAddress,
                                                "ExportMode", ExportMode,
                                                "ResizeMode", ResizeMode
                                            ).Serialize, comException))
                                        Catch ex As Exception
                                            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error setting shape character format", ex,
                                                "Name", Name,
                                                "SourceAddress", SourceAddress,
                                                "ConditionAddress", ConditionAddress,
                                                "ExportMode", ExportMode,
                                                "ResizeMode", ResizeMode
                                            ).Serialize, ex))
                                        End Try
                                    End If
                                    ' The plot area keeps the Excel chart's proportion of its
                                    ' chart area. An Excel plot 200 high in a 300 chart gives two
                                    ' thirds of the new chart's height. The top is scaled by the
                                    ' same plot-height ratio: top 30 and height 200 with a new
                                    ' plot height of 266.7 give 40.
                                    cht.PlotArea.Height =
                                        cht.ChartArea.Height * currentChart.PlotArea.Height /
                                        currentChart.ChartArea.Height
                                    cht.PlotArea.Top = cht.PlotArea.Height * currentChart.PlotArea.Top /
                                                       currentChart.PlotArea.Height

                                    For Each secGr As XlAxisGroup In axisGroups
                                        ' Empty categories are hidden with IsFiltered. The probe
                                        ' on the first category checks that the chart supports
                                        ' this. If it does not, events and automatic calculation
                                        ' are switched on and the empty data columns or rows are
                                        ' deleted from the data sheet instead. Afterwards the
                                        ' block is recalculated and calculation goes back to
                                        ' manual with events off.
                                        If IfChartRemoveEmptyColumns(CInt(secGr) - 1) Then
                                            Try
                                                If cht.ChartGroups().count > 0 Then

                                                    Dim chartGrs As PowerPoint.ChartGroups = CType(cht.ChartGroups(), PowerPoint.ChartGroups)
                                                    For groupIndex As Integer = 1 To chartGrs.Count

                                                        Dim chartGr As PowerPoint.ChartGroup = chartGrs.Item(groupIndex)
                                                        If CInt(chartGr.AxisGroup) <> CInt(secGr) Then Continue For
                                                        Dim filteredIsSupported As Boolean = True
                                                        Try
                                                            Dim test As Boolean = chartGr.FullCategoryCollection(1).IsFiltered
                                                        Catch ex As Exception
                                                            filteredIsSupported = False
                                                            currentApplication.EnableEvents = True
                                                            currentApplication.Calculation =
                                                            Excel.XlCalculation.xlCalculationAutomatic
                                                        End Try
                                                        ' Categories are visited from the last to the first,
                                                        ' so deleting a data column or row does not shift
                                                        ' categories still to be handled. Errors for a
                                                        ' single category are dropped so the others are
                                                        ' still processed.
                                                        For catNr As Integer =
                                                        CInt(chartGr.FullCategoryCollection().count) To 1 Step -1
                                                            Dim category As PowerPoint.ChartCategory = CType(chartGr.FullCategoryCollection(catNr), PowerPoint.ChartCategory)
                                                            Try
                                                                ' With a left label column present and more than one
                                                                ' value column (or row), a category's label cell is
                                                                ' deleted with its value cells when filtering is not
                                                                ' supported. Without a label column, only the value
                                                                ' cells are deleted.
                                                                If Not IsNothing(rangeData1(CInt(chartGr.AxisGroup) - 1)) Then
                                                                    Select Case plotByDirections(CInt(secGr) - 1)
                                                                        Case Excel.XlRowCol.xlRows
                                                                            If rangeData3(CInt(chartGr.AxisGroup) - 1).Columns.Count > 1 Then
                                                                                If filteredIsSupported Then
                                                                                    category.IsFiltered =
                                                                                    RangeFunctions.RangeIsEmpty(
                                                                                        CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Columns(catNr), Excel.Range))
                                                                                Else
                                                                                    If RangeFunctions.RangeIsEmpty(
                                                                                        CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Columns(catNr), Excel.Range)) Then
                                                                                        CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Columns(catNr), Excel.Range).Delete(Excel.XlDeleteShiftDirection.xlShiftToLeft)
                                                                                        CType(rangeData2(CInt(chartGr.AxisGroup) - 1).Columns(catNr), Excel.Range).Delete(Excel.XlDeleteShiftDirection.xlShiftToLeft)
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        Case Excel.XlRowCol.xlColumns
                                                                            If rangeData3(CInt(chartGr.AxisGroup) - 1).Rows.Count > 1 Then
                                                                                If filteredIsSupported Then
                                                                                    category.IsFiltered =
                                                                                    RangeFunctions.RangeIsEmpty(
                                                                                        CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Rows(catNr), Excel.Range))
                                                                                Else
                                                                                    If RangeFunctions.RangeIsEmpty(
                                                                                        CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Rows(catNr), Excel.Range)) Then
                                                                                        CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Rows(catNr), Excel.Range).Delete(
                                                                                            Excel.XlDeleteShiftDirection.xlShiftUp)
                                                                                        CType(rangeData1(CInt(chartGr.AxisGroup) - 1).Rows(catNr), Excel.Range).Delete(
                                                                                            Excel.XlDeleteShiftDirection.xlShiftUp)
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                    End Select

                                                                Else
                                                                    Select Case plotByDirections(CInt(secGr) - 1)
                                                                        Case Excel.XlRowCol.xlRows
                                                                            If filteredIsSupported Then
                                                                                category.IsFiltered =
                                                                                    RangeFunctions.RangeIsEmpty(
                                                                                        CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Columns(catNr), Excel.Range))
                                                                            ElseIf RangeFunctions.RangeIsEmpty(CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Columns(catNr), Excel.Range)) Then
                                                                                CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Columns(catNr), Excel.Range).Delete(
                                                                                    Excel.XlDeleteShiftDirection.xlShiftToLeft)
                                                                            End If
                                                                        Case Excel.XlRowCol.xlColumns
                                                                            If filteredIsSupported Then
                                                                                category.IsFiltered =
                                                                                    RangeFunctions.RangeIsEmpty(
                                                                                        CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Rows(catNr), Excel.Range))
                                                                            ElseIf RangeFunctions.RangeIsEmpty(CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Rows(catNr), Excel.Range)) Then
                                                                                CType(rangeData3(CInt(chartGr.AxisGroup) - 1).Rows(catNr), Excel.Range).Delete(
                                                                                    Excel.XlDeleteShiftDirection.xlShiftUp)
                                                                            End If
                                                                    End Select
                                                                End If
                                                            Catch ex2 As System.Runtime.InteropServices.COMException
                                                            Catch ex2 As Exception
                                                            End Try

                                                        Next
                                                        If Not filteredIsSupported Then
                                                            rangeData3(CInt(chartGr.AxisGroup) - 1).Calculate()
                                                            currentApplication.EnableEvents = False
                                                            currentApplication.Calculation =
                                                            Excel.XlCalculation.xlCalculationManual
                                                        End If

                                                    Next
                                                End If
                                            Catch ex As System.Runtime.InteropServices.COMException
                                                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error setting chart category visibility", ex,
                                                    "Name", Name,
                                                    "SourceAddress", SourceAddress,
                                                    "ConditionAddress", ConditionAddress,
                                                    "ExportMode", ExportMode,
                                                    "ResizeMode", ResizeMode
                                                ).Serialize, ex))
                                            Catch ex As Exception
                                                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error setting chart category visibility", ex,
                                                    "Name", Name,
                                                    "SourceAddress", SourceAddress,
                                                    "ConditionAddress", ConditionAddress,
                                                    "ExportMode", ExportMode,
                                                    "ResizeMode", ResizeMode
                                                ).Serialize, ex))
                                            End Try

                                        End If
                                    Next
                                Else
                                    ' No chart was found at SourceAddress, so a message is written
                                    ' into the original shape and no new chart is made.
                                    If Shape.HasTextFrame Then
                                        WriteTextToShape("Shape """ & SourceAddress & """ not found in Excel", Shape,
                                                     Nothing, Nothing)
                                    End If
                                End If
                            Catch comException As System.Runtime.InteropServices.COMException
                                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error creating the chart", comException,
                                    "Name", Name,
                                    "SourceAddress", SourceAddress,
                                    "ConditionAddress", ConditionAddress,
                                    "ExportMode", ExportMode,
                                    "ResizeMode", ResizeMode
                                ).Serialize, comException))
                            Catch ex As Exception
                                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error creating the chart", ex,
                                    "Name", Name,
                                    "SourceAddress", SourceAddress,
                                    "ConditionAddress", ConditionAddress,
                                    "ExportMode", ExportMode,
                                    "ResizeMode", ResizeMode
                                ).Serialize, ex))
                            Finally
                                ' Interactive is switched back off and the processing mode
                                ' restored, each retried. When any sort setting is in use, the
                                ' chart's data workbook is closed and its Excel application told
                                ' to quit.
                                If Not IsNothing(application) Then
                                    MiscFunctions.ReTryUntilSuccess(Sub() application.Interactive = False, log, 0, 10)
                                    MarshalHelper.Release(application)
                                End If
                                If Not IsNothing(chartWorkbookHelp) Then
                                    MiscFunctions.ReTryUntilSuccess(Sub() chartWorkbookMode.Restore(), log, 100, 10)
                                    If (Not String.IsNullOrEmpty(SortChartSeriesRows(0))) OrElse
                                       (Not String.IsNullOrEmpty(SortChartSeriesColumns(0))) OrElse
                                       (Not String.IsNullOrEmpty(SortChartSeriesRows(1))) OrElse
                                       (Not String.IsNullOrEmpty(SortChartSeriesColumns(1))) Then
                                        MiscFunctions.ReTryUntilSuccess(Sub() chartWorkbookHelp.Close(), log, 100, 10)
                                        MiscFunctions.ReTryUntilSuccess(Sub() currentApplication.Quit(), log, 100, 10)
                                    End If
                                End If
                                MarshalHelper.Release(cht)
                                MarshalHelper.Release(chartWorkSheetHelp)
                                MarshalHelper.Release(chartWorkbookHelp)
                                cht = Nothing
                                chartWorkSheetHelp = Nothing
                                chartWorkbookHelp = Nothing
                                MarshalHelper.Release(currentInspector)
                                MarshalHelper.Release(currentWindows)
                                currentInspector = Nothing
                                currentWindows = Nothing
                            End Try
#End Region
                    End Select

                    ' The replacement takes the old name and is sent back one step at a time until
                    ' its z-order is no higher than the saved one. A copy pasted at position 7 for
                    ' an original at 3 moves back four times. The abort flag is checked on each
                    ' step.
                    If Not IsNothing(CopiedShape) Then
                        CopiedShape.Name = currentShapeName
                        While CopiedShape.ZOrderPosition > currentZOrder
                            If Slide.Presentation.VM.AM.Abort Then
                                Return False
                            End If
                            CopiedShape.ZOrder(MsoZOrderCmd.msoSendBackward)
                        End While

                        ' The original is deleted unless it is a placeholder in Text, Filename or
                        ' ExcelChart mode. In those three modes a placeholder stays on the slide
                        ' beside the new shape. Shape then refers to the replacement for the rest
                        ' of Make.
                        If Not asPlaceholder OrElse (ExportMode <> SM_ExportMode.Text AndAlso ExportMode <>
                            SM_ExportMode.Filename AndAlso ExportMode <> SM_ExportMode.ExcelChart) Then
                            Shape.Delete()
                        End If
                        Shape = CopiedShape
                    End If

                    ' A second resize pass sets the final shape into the original box, now that
                    ' the real content size is known. ScaleToFit locks the aspect ratio and binds
                    ' the tighter side: a 300 × 100 result in a 200 × 150 box has 200/300 <
                    ' 150/100, so the width becomes 200 and the height follows to 66.7.
                    If ResizeModeApplicable(ExportMode) Then
                        Select Case ResizeMode 'second time to remove disproportionality of plots that require adjusting height and width
                            Case SM_ResizeMode.NoResize
                                Shape.LockAspectRatio = MsoTriState.msoFalse
                            Case Else
                                Shape.LockAspectRatio = MsoTriState.msoTrue
                        End Select
                        Select Case ResizeMode 'second time to remove disproportionality of plots that require adjusting height and width
                            Case SM_ResizeMode.NoResize
                                Shape.Width = currentWidth
                                Shape.Height = currentHeight
                            Case SM_ResizeMode.ResizeHeight
                                Shape.Width = currentWidth
                            Case SM_ResizeMode.ResizeWidth
                                Shape.Height = currentHeight
                            Case SM_ResizeMode.ScaleToFit
                                If currentWidth / Shape.Width < currentHeight / Shape.Height Then
                                    'box narrower in relation to the shape, so the width binds
                                    Shape.Width = currentWidth
                                Else
                                    'box lower in relation to the shape (or equal), so the height binds
                                    Shape.Height = currentHeight
                                End If
                        End Select
                    End If

                    ' Alignment places a new shape inside the original box. With the box at left
                    ' 50 and width 200, a 160-wide shape goes to 50 for Left, 70 for Center and 90
                    ' for Right; the same rule applies vertically. Shapes changed in place keep
                    ' their position.
                    If Not IsNothing(CopiedShape) Then
                        Select Case HorizontalAlignment
                            Case SM_HorizontalAlignment.Left
                                Shape.Left = CSng(currentLeft)
                            Case SM_HorizontalAlignment.Center
                                Shape.Left = CSng(currentLeft + (currentWidth - Shape.Width) * 0.5)
                            Case SM_HorizontalAlignment.Right
                                Shape.Left = CSng(currentLeft + (currentWidth - Shape.Width))
                        End Select

                        Select Case VerticalAlignment
                            Case SM_VerticalAlignment.Top
                                Shape.Top = CSng(currentTop)
                            Case SM_VerticalAlignment.Middle
                                Shape.Top = CSng(currentTop + (currentHeight - Shape.Height) * 0.5)
                            Case SM_VerticalAlignment.Bottom
                                Shape.Top = CSng(currentTop + (currentHeight - Shape.Height))
                        End Select
                    End If
                Else
                    shapeIsExcludedForScaling = True
                End If
            Else
                shapeIsExcludedForScaling = True
            End If

            ' Scaling runs whether or not the export above ran, and whenever it applies it clears
            ' the excluded mark. The factors are read from the X and Y cells. A missing or
            ' non-numeric value means 1 and is logged as a warning. Zero or negative values are
            ' clamped to 0.00001 so the shape never collapses to nothing or flips.
            If EnableScaling AndAlso ScalingApplicable(ExportMode) Then
                shapeIsExcludedForScaling = False
                log.Log(New LogEntry(LoggingEventType.Start, New JSONLogEntryBase("Starting scape scaling", "Name", Name).Serialize, Nothing))

                Dim scaleAnchorX As Excel.Range = Nothing
                Dim scaleAnchorY As Excel.Range = Nothing
                Dim scaleFactorX As Single
                Dim scaleFactorY As Single
                ' The current aspect-ratio lock is saved and unlocked while scaling, so width and
                ' height can change by different factors. It is put back after a successful scale.
                Dim lockAspectRatio As MsoTriState = Shape.LockAspectRatio

                scaleAnchorX = RangeFunctions.GetRangeFromString(wb, ScaleXAddress)
                scaleAnchorY = RangeFunctions.GetRangeFromString(wb, ScaleYAddress)
                If Not RangeFunctions.RangeIsEmpty(scaleAnchorX) AndAlso IsNumeric(scaleAnchorX.Value(Type.Missing)) Then
                    scaleFactorX = CType(scaleAnchorX.Value(Type.Missing), Single)
                    If scaleFactorX <= 0 Then scaleFactorX = 0.00001
                Else
                    If IsNothing(scaleAnchorX) Then
                        log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryBase("Scale Y value missing or invalid for shape. Set to 1 instead",
                            "Name", Shape.Name,
                            "scaleX", "null"
                            ).Serialize, Nothing))
                    Else
                        log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryBase("Scale Y value missing or invalid for shape. Set to 1 instead",
                            "Name", Shape.Name,
                            "Address", scaleAnchorX.Address(),
                            "scaleX", scaleAnchorX.Value(Type.Missing)
                            ).Serialize, Nothing))
                    End If

                    scaleFactorX = 1
                End If
                If Not RangeFunctions.RangeIsEmpty(scaleAnchorY) AndAlso IsNumeric(scaleAnchorY.Value(Type.Missing)) Then
                    scaleFactorY = CType(scaleAnchorY.Value(Type.Missing), Single)
                    If scaleFactorY <= 0 Then scaleFactorY = 0.00001
                Else
                    If IsNothing(scaleAnchorY) Then
                        log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryBase("Scale Y value missing or invalid for shape. Set to 1 instead",
                            "Name", Shape.Name,
                            "ScaleY", "null"
                            ).Serialize, Nothing))
                    Else
                        log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryBase("Scale Y value missing or invalid for shape. Set to 1 instead",
                            "Name", Shape.Name,
                            "Address", scaleAnchorY.Address(),
                            "ScaleY", scaleAnchorY.Value(Type.Missing)
                            ).Serialize, Nothing))
                    End If

                    scaleFactorY = 1
                End If

                ' Nothing is scaled when both factors are exactly 1.
                If Not scaleFactorX = 1 OrElse Not scaleFactorY = 1 Then
                    Try
                        Shape.LockAspectRatio = MsoTriState.msoFalse
                        ' The anchor fixes which edge stays in place. Left keeps the left edge,
                        ' Right keeps the right edge through msoScaleFromBottomRight, and None
                        ' scales around the centre. The vertical anchor works the same way for
                        ' top, bottom and middle. A factor of 0.5 with anchor Right halves the
                        ' width while the right edge stays put.
                        Select Case ScaleXAnchor
                            Case SM_ScaleXAnchor.Left
                                If Not scaleFactorX = 1 Then
                                    Shape.ScaleWidth(scaleFactorX, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
                                End If
                                If Not scaleFactorY = 1 Then
                                    Select Case ScaleYAnchor
                                        Case SM_ScaleYAnchor.Top
                                            Shape.ScaleHeight(scaleFactorY, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
                                        Case SM_ScaleYAnchor.Bottom
                                            Shape.ScaleHeight(scaleFactorY, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromBottomRight)
                                        Case SM_ScaleYAnchor.None
                                            Shape.ScaleHeight(scaleFactorY, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromMiddle)
                                    End Select
                                End If
                            Case SM_ScaleXAnchor.Right
                                If Not scaleFactorX = 1 Then
                                    Shape.ScaleWidth(scaleFactorX, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromBottomRight)
                                End If
                                If Not scaleFactorY = 1 Then
                                    Select Case ScaleYAnchor
                                        Case SM_ScaleYAnchor.Top
                                            Shape.ScaleHeight(scaleFactorY, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
                                        Case SM_ScaleYAnchor.Bottom
                                            Shape.ScaleHeight(scaleFactorY, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromBottomRight)
                                        Case SM_ScaleYAnchor.None
                                            Shape.ScaleHeight(scaleFactorY, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromMiddle)
                                    End Select
                                End If
                            Case SM_ScaleXAnchor.None
                                If Not scaleFactorX = 1 Then
                                    Shape.ScaleWidth(scaleFactorX, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromMiddle)
                                End If
                                If Not scaleFactorY = 1 Then
                                    Select Case ScaleYAnchor
                                        Case SM_ScaleYAnchor.Top
                                            Shape.ScaleHeight(scaleFactorY, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
                                        Case SM_ScaleYAnchor.Bottom
                                            Shape.ScaleHeight(scaleFactorY, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromBottomRight)
                                        Case SM_ScaleYAnchor.None
                                            Shape.ScaleHeight(scaleFactorY, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromMiddle)
                                    End Select
                                End If
                        End Select
                    Catch comException As System.Runtime.InteropServices.COMException
                        ' A scaling failure is reported to Statistics, logged, and ends Make with
                        ' False. The Finally still runs.
                        Statistics.CurrentReportResult(LoggingEventType.Exception, comException.Message)
                        log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error scaling shape", comException,
                            "Name", Name
                            ).Serialize, comException))
                        Return False
                    Catch ex As Exception
                        Statistics.CurrentReportResult(LoggingEventType.Exception, ex.Message)
                        log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error scaling shape", ex,
                            "Name", Name
                            ).Serialize, ex))
                        Return False
                    End Try
                    Shape.LockAspectRatio = lockAspectRatio
                End If

            End If
            ' Shapes whose export was skipped and that had no scaling applied are marked as
            ' excluded in the statistics.
            If shapeIsExcludedForScaling Then Statistics.CurrentMarkExcluded()

            ' With ConditionMetActionDelete set and a condition range present, a condition that is
            ' neither True nor "1" deletes the shape. Since the export was skipped for the same
            ' condition, this removes the untouched original. A shape without a condition range is
            ' never deleted here.
            If ConditionMetActionDelete AndAlso Not IsNothing(Shape) AndAlso Not IsNothing(conditionRange) AndAlso
                    Not True.Equals(conditionRange.Value(Type.Missing)) AndAlso CStr(conditionRange.Value(Type.Missing)) <> "1" Then
                Shape.Delete()
                Shape = Nothing
            End If
            Return True

        Catch comException As System.Runtime.InteropServices.COMException
            ' Exceptions not handled inside a branch end here. They are reported to Statistics and
            ' logged with the delete setting, and the method returns False.
            Statistics.CurrentReportResult(LoggingEventType.Exception, comException.Message)
            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error making Shape", comException,
                "Name", Name,
                "ConditionMetActionDelete", ConditionMetActionDelete
                ).Serialize, comException))
            Return False
        Catch ex As Exception
            Statistics.CurrentReportResult(LoggingEventType.Exception, ex.Message)
            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error making Shape", ex,
                "Name", Name,
                "ConditionMetActionDelete", ConditionMetActionDelete
                ).Serialize, ex))
            Return False
        Finally
            ' Runs on every exit. Tags starting with TAG_Prefix are removed from Shape, which by
            ' now may be the replacement or Nothing. The COM references held in this method's
            ' locals are released, and the statistics entry opened at the start is closed.
            PowerpointFunctions.RemoveAllTagsStartingWith(Shape, TAG_Prefix)
            MarshalHelper.Release(CopiedShape)
            CopiedShape = Nothing
            MarshalHelper.Release(ShapeToCopy)
            MarshalHelper.Release(conditionRange)
            MarshalHelper.Release(currentSlide)
            MarshalHelper.Release(shapeToCopyTo)
            MarshalHelper.Release(helpShapes)
            Statistics.CurrentStop(LoggingEventType.Start)
        End Try

    End Function

End Class
