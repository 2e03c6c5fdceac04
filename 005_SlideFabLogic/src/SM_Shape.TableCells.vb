' Copies Excel cell formatting onto PowerPoint table cells through Office interop, as part of
' SM_Shape. The fill-and-border method works per cell: it copies the displayed fill or gradient,
' then walks the four edges and hands each one to a border routine. The text-only method goes per
' character, but only where the Excel font has mixed values. It then always calls
' ApplyConditionalFontFormatting. Each method reads from the Excel Range's DisplayFormat so
' conditional formatting is included, releases the COM objects it obtained, and logs failures
' instead of throwing.
Imports System.Windows
Imports GarveVio
Imports GarveVio.AltaVel
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.PowerPoint

Partial Public Class SM_Shape

    ''' <summary>
    ''' Applies the displayed fill, including linear and rectangular gradients, plus the four edge
    ''' borders of one Excel cell to one PowerPoint cell. Exceptions are logged with the cell
    ''' shape's name rather than raised to the caller.
    ''' </summary>
    Private Sub AssignFromExcelRangeFormattingToPowerpointCell(ByRef range As Range, ByRef cell As Cell, ByVal log As HSLogger)

        Dim cellShape = cell.Shape
        ' DisplayFormat reflects conditional formatting, while range.Interior holds the cell's own
        ' fill; comparing the two below tells whether a rule changed the colour.
        Dim displayFormat As DisplayFormat = range.DisplayFormat
        Dim excelInterior As Microsoft.Office.Interop.Excel.Interior = displayFormat.Interior
        Dim sourceInterior As Microsoft.Office.Interop.Excel.Interior = range.Interior '1052306
        Dim cellFill As Microsoft.Office.Interop.PowerPoint.FillFormat = cellShape.Fill
        Dim cellFillColorFormat = cellFill.ForeColor

        ' Cells inside a merged area other than its top-left anchor are skipped entirely, so a
        ' merge is formatted only once from its first cell. For example, if B2 is part of a merge
        ' A1:C3, MergeArea.Row 1 is less than 2 and nothing is applied.
        If Not (range.MergeCells AndAlso (range.MergeArea.Row < range.Row OrElse range.MergeArea.Column < range.Column)) Then
            Try

                '1226163 removing cell fill sections since they're not pertinent

                'move the excel to the power point
                If excelInterior.Gradient Is Nothing Then
                    ' The solid colour is copied only when the displayed colour differs from the
                    ' cell's own colour, so cells whose fill was not changed by conditional
                    ' formatting keep their PowerPoint fill.
                    If CInt(excelInterior.Color) <> CInt(sourceInterior.Color) Then
                        cellFillColorFormat.RGB = excelInterior.Color
                    End If
                Else
                    Try
                        ' Only the linear and rectangular gradient patterns build stops; any other
                        ' pattern falls straight through to the stop deletion below.
                        Select Case CType(excelInterior.Pattern, XlPattern)
                            Case XlPattern.xlPatternLinearGradient
                                Dim linearGradient As LinearGradient = excelInterior.Gradient
                                Dim excelStops As ColorStops = linearGradient.ColorStops
                                ' TwoColorGradient sets up a gradient fill with its own pair of
                                ' stops; the Excel stops are then inserted in order, and the angle
                                ' is copied from the Excel gradient's Degree.
                                cellFill.TwoColorGradient(MsoGradientStyle.msoGradientHorizontal, 1)
                                Dim i As Integer

                                For i = 1 To excelStops.Count
                                    Dim stop1 As ColorStop = excelStops(i)
                                    Dim gradStops1 As GradientStops = cellFill.GradientStops
                                    gradStops1.Insert(stop1.Color, stop1.Position)
                                    MarshalHelper.Release(gradStops1)
                                    MarshalHelper.Release(stop1)
                                    gradStops1 = Nothing
                                    stop1 = Nothing
                                Next
                                cellFill.GradientAngle = linearGradient.Degree
                                MarshalHelper.Release(excelStops) : MarshalHelper.Release(linearGradient)
                                excelStops = Nothing : linearGradient = Nothing
                            Case XlPattern.xlPatternRectangularGradient
                                Dim excelStops As ColorStops = CType(excelInterior.Gradient, RectangularGradient).ColorStops
                                ' A RectangleLeft of exactly 0.5 is treated as a gradient
                                ' radiating from the centre.
                                If CType(excelInterior.Gradient, RectangularGradient).RectangleLeft = 0.5 Then
                                    cellShape.Fill.TwoColorGradient(MsoGradientStyle.msoGradientFromCenter, 1)
                                Else
                                    Dim excelConvert As RectangularGradient = CType(excelInterior.Gradient, RectangularGradient)
                                    ' The four rectangle coordinates are joined into a key that
                                    ' matches a case only when each one is 0 or 1. For example,
                                    ' Top 1, Bottom 1, Left 0, Right 0 gives "1100" and selects
                                    ' corner variant 3. Any other combination applies no preset
                                    ' but still inserts the stops.
                                    Dim rectDefinition = excelConvert.RectangleTop.ToString() & excelConvert.RectangleBottom.ToString() & excelConvert.RectangleLeft.ToString() & excelConvert.RectangleRight.ToString()
                                    Select Case rectDefinition
                                        Case "0000"
                                            cellFill.TwoColorGradient(MsoGradientStyle.msoGradientFromCorner, 1)
                                        Case "0011"
                                            cellFill.TwoColorGradient(MsoGradientStyle.msoGradientFromCorner, 2)
                                        Case "1100"
                                            cellFill.TwoColorGradient(MsoGradientStyle.msoGradientFromCorner, 3)
                                        Case "1111"
                                            cellFill.TwoColorGradient(MsoGradientStyle.msoGradientFromCorner, 4)
                                    End Select
                                    MarshalHelper.Release(excelConvert)
                                    excelConvert = Nothing
                                End If

                                ' Rectangular gradient stops are inserted from the last to the
                                ' first, the reverse of the linear case.
                                For i = excelStops.Count To 1 Step -1
                                    Dim stop1 As ColorStop = excelStops.Item(i)
                                    cellShape.Fill.GradientStops.Insert(stop1.Color, stop1.Position)
                                    MarshalHelper.Release(stop1)
                                    stop1 = Nothing
                                Next
                                MarshalHelper.Release(excelStops)
                                excelStops = Nothing
                        End Select

                        Dim gradientStops As GradientStops = cellFill.GradientStops
                        ' Deletes the stop at index 1 twice, which strips the first two entries in
                        ' the collection. With the Excel stops added after the pair created by
                        ' TwoColorGradient, this leaves only the copied stops.
                        For i = 1 To 2
                            gradientStops.Delete(1)
                        Next
                    Catch ex As Exception
                        ' A gradient failure is logged and does not stop the border copy that
                        ' follows.
                        log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error applying color gradient", ex, {"Name", cellShape.Name}).Serialize, ex))
                    End Try
                End If

                ' Each pass maps one edge to its PowerPoint and Excel border identifiers, left,
                ' right, top, then bottom. The abort flag is checked before every edge, and
                ' leaving here skips the releases further down.
                For index = 1 To 4
                    If Slide.Presentation.VM.AM.Abort Then Exit Sub
                    Dim powerpointBorder As PpBorderType
                    Dim excelBorder As XlBordersIndex
                    Select Case index
                        Case 1
                            powerpointBorder = PpBorderType.ppBorderLeft
                            excelBorder = XlBordersIndex.xlEdgeLeft
                        Case 2
                            powerpointBorder = PpBorderType.ppBorderRight
                            excelBorder = XlBordersIndex.xlEdgeRight
                        Case 3
                            powerpointBorder = PpBorderType.ppBorderTop
                            excelBorder = XlBordersIndex.xlEdgeTop
                        Case 4
                            powerpointBorder = PpBorderType.ppBorderBottom
                            excelBorder = XlBordersIndex.xlEdgeBottom
                    End Select

                    AssignFromExcelRangeBorderToPowerPointCell(range, excelBorder, cell, powerpointBorder, log)
                Next

                ' Releases the interop objects obtained at the top once fill and borders are done.
                ' This happens only on the success path inside the Try.
                MarshalHelper.Release(cellShape)
                MarshalHelper.Release(displayFormat)
                MarshalHelper.Release(excelInterior)
                MarshalHelper.Release(sourceInterior)
                MarshalHelper.Release(cellFill)
                MarshalHelper.Release(cellFillColorFormat)

                cellShape = Nothing
                displayFormat = Nothing
                excelInterior = Nothing
                sourceInterior = Nothing
                cellFill = Nothing
                cellFillColorFormat = Nothing

            Catch ex As Exception
                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error applying format from Excel Range to Powerpoint Cell", ex, {"Name", cellShape.Name}).Serialize, ex))
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Copies character-level font attributes from an Excel cell to a PowerPoint cell's text, then
    ''' calls ApplyConditionalFontFormatting with the PowerPoint font, the cell's own font and its
    ''' displayed font.
    ''' </summary>
    Private Sub AssignFromExcelRangeFormattingToPowerpointCellTextOnly(ByRef range As Range, ByRef cell As Cell, ByVal log As HSLogger)
        Dim cellShape = cell.Shape
        ' The same merge-anchor rule as the fill method: non-anchor cells of a merged area are
        ' left untouched.
        If Not (range.MergeCells AndAlso (range.MergeArea.Row < range.Row OrElse range.MergeArea.Column < range.Column)) Then
            Try
                If cellShape.HasTextFrame = MsoTriState.msoTrue Then
                    Dim displayFormat As DisplayFormat = range.DisplayFormat
                    Dim excelCharacterFont As Microsoft.Office.Interop.Excel.Font = displayFormat.Font
                    Dim sourceFont As Microsoft.Office.Interop.Excel.Font = range.Font
                    Dim cellTextFrame As Microsoft.Office.Interop.PowerPoint.TextFrame = cellShape.TextFrame
                    Dim cellTextRange As TextRange = cellTextFrame.TextRange
                    Dim powerpointFont As Microsoft.Office.Interop.PowerPoint.Font = cellTextRange.Font
                    Try

                        ' The current subscript and superscript state of the PowerPoint text is
                        ' captured before any change, because the branches below decide whether to
                        ' clear or set these flags from it.
                        Dim fontSubscript As Boolean = cellTextRange.Font.Subscript = MsoTriState.msoTrue
                        Dim fontSuperscript As Boolean = cellTextRange.Font.Superscript = MsoTriState.msoTrue
                        'Preliminary assignments
                        With sourceFont
                            ' Excel returns DBNull for a Range font property when characters
                            ' within the cell differ. Each flag records which attributes vary and
                            ' therefore need copying one character at a time.
                            Dim nameNull As Boolean = IsDBNull(.Name)
                            Dim sizeNull As Boolean = IsDBNull(.Size)
                            Dim boldNull As Boolean = IsDBNull(.Bold)
                            Dim italicNull As Boolean = IsDBNull(.Italic)
                            Dim underNull As Boolean = IsDBNull(.Underline)
                            Dim superscriptNull As Boolean = IsDBNull(.Superscript)
                            Dim subscriptNull As Boolean = IsDBNull(.Subscript)
                            Dim strikethroughNull As Boolean = IsDBNull(.Strikethrough)
                            Dim colorNull As Boolean = IsDBNull(.Color)
                            Dim shadowNull As Boolean = IsDBNull(.Shadow)
                            ' The per-character pass runs only if at least one attribute is mixed,
                            ' and then copies only the mixed attributes. Uniform fonts skip
                            ' straight to ApplyConditionalFontFormatting.
                            If nameNull OrElse sizeNull OrElse boldNull OrElse italicNull OrElse underNull OrElse superscriptNull OrElse subscriptNull OrElse strikethroughNull OrElse colorNull OrElse shadowNull Then
                                Dim baseSize As Single = cellTextRange.Font.Size
                                ' The loop relies on each index addressing the same character in
                                ' the Excel cell text and the PowerPoint cell text.
                                For characterIndex = 1 To cellTextRange.Characters(-1, -1).Count
                                    Dim excelCharacterValue As Microsoft.Office.Interop.Excel.Font = range.DisplayFormat.Characters(characterIndex, 1).Font
                                    Dim powerpointCharacterValue As Microsoft.Office.Interop.PowerPoint.Font = cellTextRange.Characters(characterIndex, 1).Font

                                    If nameNull = True Then
                                        powerpointCharacterValue.Name = excelCharacterValue.Name
                                    End If
                                    If sizeNull = True Then
                                        ' Sizes are scaled relative to the first Excel character
                                        ' rather than copied. With a PowerPoint base size of 12,
                                        ' an Excel first character of 10 and a current character
                                        ' of 20, the result is 12 * 20 / 10 = 24.
                                        powerpointCharacterValue.Size = baseSize * excelCharacterValue.Size / range.Characters(1, 1).Font.Size
                                    End If
                                    If boldNull = True Then
                                        powerpointCharacterValue.Bold = excelCharacterValue.Bold
                                    End If
                                    If italicNull = True Then
                                        powerpointCharacterValue.Italic = excelCharacterValue.Italic
                                    End If
                                    If underNull = True Then
                                        ' PowerPoint underline is a Boolean here, so every Excel
                                        ' underline style other than none, double included,
                                        ' becomes a plain underline.
                                        powerpointCharacterValue.Underline = excelCharacterValue.Underline <> XlUnderlineStyle.xlUnderlineStyleNone
                                    End If
                                    ' If the PowerPoint text is already superscript, it is only
                                    ' cleared on characters that are not superscript in Excel.
                                    ' Subscript is handled the same way. Otherwise subscript is
                                    ' set where Excel has it, and superscript only where subscript
                                    ' was not applied.
                                    If fontSuperscript = True Then
                                        If superscriptNull AndAlso Not excelCharacterValue.Superscript Then
                                            powerpointCharacterValue.Superscript = MsoTriState.msoFalse
                                        End If
                                    Else
                                        If fontSubscript = True Then
                                            If subscriptNull AndAlso Not excelCharacterValue.Subscript Then
                                                powerpointCharacterValue.Subscript = MsoTriState.msoFalse
                                            End If
                                        Else
                                            If subscriptNull AndAlso excelCharacterValue.Subscript Then
                                                powerpointCharacterValue.Subscript = MsoTriState.msoTrue
                                            Else
                                                If superscriptNull AndAlso excelCharacterValue.Superscript Then
                                                    powerpointCharacterValue.Superscript = MsoTriState.msoTrue
                                                End If
                                            End If
                                        End If
                                    End If
                                    If strikethroughNull = True Then
                                        ' Strikethrough and colour are written through TextFrame2,
                                        ' whose Font exposes StrikeThrough and a Fill colour,
                                        ' addressed by the same character index.
                                        cellShape.TextFrame2.TextRange(characterIndex, 1).Font.StrikeThrough = excelCharacterValue.Strikethrough
                                    End If
                                    If colorNull = True Then
                                        cellShape.TextFrame2.TextRange(characterIndex, 1).Font.Fill.ForeColor.RGB = excelCharacterValue.Color
                                    End If
                                    If shadowNull = True Then
                                        powerpointCharacterValue.Shadow = excelCharacterValue.Shadow
                                    End If
                                Next
                            End If
                        End With
                    Catch ex As System.Runtime.InteropServices.COMException
                        ' COM and other exceptions are logged alike with the shape's name,
                        ' addresses and modes. Execution then continues, so the conditional font
                        ' step still runs after a failed character pass.
                        log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error setting table cell character format", ex, {"Name", Name,
                                                                                                                                                       "SourceAddress", SourceAddress,
                                                                                                                                                       "ConditionAddress", ConditionAddress,
                                                                                                                                                       "ExportMode", ExportMode,
                                                                                                                                                       "ResizeMode", ResizeMode}).Serialize, ex))
                    Catch ex As Exception
                        log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error setting table cell character format", ex, {"Name", Name,
                                                                                                                                                   "SourceAddress", SourceAddress,
                                                                                                                                                   "ConditionAddress", ConditionAddress,
                                                                                                                                                   "ExportMode", ExportMode,
                                                                                                                                                   "ResizeMode", ResizeMode}).Serialize, ex))
                    End Try
                    ' Runs whether or not the character pass happened, receiving the PowerPoint
                    ' font plus both the source and displayed Excel fonts.
                    ApplyConditionalFontFormatting(powerpointFont, sourceFont, excelCharacterFont)

                    MarshalHelper.Release(excelCharacterFont)
                    MarshalHelper.Release(sourceFont)
                    MarshalHelper.Release(cellTextFrame)
                    MarshalHelper.Release(cellTextRange)
                    MarshalHelper.Release(powerpointFont)
                    MarshalHelper.Release(displayFormat)

                    excelCharacterFont = Nothing
                    sourceFont = Nothing
                    cellTextFrame = Nothing
                    cellTextRange = Nothing
                    powerpointFont = Nothing
                    displayFormat = Nothing
                End If

                MarshalHelper.Release(cellShape)
                cellShape = Nothing

            Catch ex As Exception
                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error applying format from Excel Range to Powerpoint Cell", ex, {"Name", cellShape.Name}).Serialize, ex))
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Maps one Excel edge border, as displayed including conditional formatting, onto one
    ''' PowerPoint cell border by copying its colour, dash style and visibility.
    ''' </summary>
    Private Sub AssignFromExcelRangeBorderToPowerPointCellUnconditioned(ByVal range As Range, ByVal currentExcelBorderEnumItem As XlBordersIndex, ByVal cell As Cell, ByVal currentPowerpointBorderEnumItem As PpBorderType, ByRef log As HSLogger)
        Try
            Dim powerpointLineVisible As Boolean = True
            Dim cellBorders As Microsoft.Office.Interop.PowerPoint.Borders = cell.Borders
            Dim powerpointLine As Microsoft.Office.Interop.PowerPoint.LineFormat = cellBorders(currentPowerpointBorderEnumItem)
            Dim displayFormat As DisplayFormat = range.DisplayFormat
            Dim excelBorders As Microsoft.Office.Interop.Excel.Borders = displayFormat.Borders
            Dim excelLine As Border = excelBorders(currentExcelBorderEnumItem)

            '1227904
            Dim source As XlLineStyle = excelLine.LineStyle
            Dim destinationColor = powerpointLine.ForeColor
            ' Colour is copied before the style is examined, so it is set even when the edge ends
            ' up hidden.
            destinationColor.RGB = excelLine.Color
            Select Case source
                ' A missing Excel border hides the PowerPoint line and makes it fully transparent.
                ' Clearing the flag stops the visibility reset below from showing it again.
                Case XlLineStyle.xlLineStyleNone            'no line
                    powerpointLine.Visible = MsoTriState.msoFalse
                    powerpointLine.Transparency = 1
                    powerpointLineVisible = False
                Case XlLineStyle.xlContinuous
                    powerpointLine.Visible = MsoTriState.msoTrue
                Case XlLineStyle.xlDash         'dash
                    powerpointLine.DashStyle = MsoLineDashStyle.msoLineDash
                Case XlLineStyle.xlDot         'dotted
                    powerpointLine.DashStyle = MsoLineDashStyle.msoLineRoundDot
                ' A double Excel border becomes a solid thin-thin compound line.
                Case XlLineStyle.xlDouble         'double
                    powerpointLine.DashStyle = MsoLineDashStyle.msoLineSolid
                    powerpointLine.Style = MsoLineStyle.msoLineThinThin
                '1076683 metadata for all borders
                Case XlLineStyle.xlDashDotDot         'DashDotDot
                    powerpointLine.DashStyle = MsoLineDashStyle.msoLineDashDotDot
                Case XlLineStyle.xlDashDot         'DashDot
                    powerpointLine.DashStyle = MsoLineDashStyle.msoLineDashDot
                Case XlLineStyle.xlSlantDashDot
                    powerpointLine.DashStyle = MsoLineDashStyle.msoLineLongDashDot
                ' Unlisted Excel styles leave the existing PowerPoint dash style as it is, but the
                ' line is still made visible below.
                Case Else
            End Select

            ' Every style except none ends up visible with zero transparency, undoing a hidden
            ' state left by an earlier copy.
            If powerpointLineVisible Then
                powerpointLine.Visible = MsoTriState.msoTrue
                powerpointLine.Transparency = 0
            End If

            MarshalHelper.Release(cellBorders)
            MarshalHelper.Release(powerpointLine)
            MarshalHelper.Release(destinationColor)
            MarshalHelper.Release(displayFormat)
            MarshalHelper.Release(excelBorders)
            MarshalHelper.Release(excelLine)
            MarshalHelper.Release(source)

            cellBorders = Nothing
            powerpointLine = Nothing
            destinationColor = Nothing
            displayFormat = Nothing
            excelBorders = Nothing
            excelLine = Nothing
            source = 0

        Catch ex As Exception
            ' The log entry uses the owning shape's name and the cell's A1 address, so the failing
            ' cell can be located.
            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error setting cell borders", ex, {"Name", Shape.Name,
                                                                                                          "SourceAddress", range.Address(Type.Missing, Type.Missing, XlReferenceStyle.xlA1)}).Serialize, ex))
        End Try
    End Sub

End Class
