' Copies the visible result of Excel conditional formatting onto PowerPoint shapes and table
' cells. Each routine compares a range's DisplayFormat, which reflects any conditional formats in
' effect, with the range's own base formatting, and writes to the PowerPoint object only the
' properties that differ: font, outline, solid or gradient fill, and per-edge cell borders.
' Alignment is copied directly, without any comparison.
' ApplyExcelConditionalFormatToPowerpointShape handles shapes: it clears list-object formatting
' from the range, hands font work to ApplyConditionalFontFormatting, and restores the list-object
' formatting in its Finally block. Intermediate COM objects are mostly held in variables and
' passed to MarshalHelper.Release, and the border and shape routines log errors instead of
' rethrowing them.
Imports GarveVio
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports MsoTriState = Microsoft.Office.Core.MsoTriState

Partial Public Class SM_Shape

    ''' <summary>
    ''' Maps one Excel border edge of a range onto one PowerPoint table-cell border. A colour
    ''' difference or a line-style difference between displayed and base formatting marks the border
    ''' as modified. A modified border is then forced visible and opaque at the end. A range whose
    ''' conditional formats leave this edge untouched changes nothing on the cell.
    ''' </summary>
    Private Sub AssignFromExcelRangeBorderToPowerPointCell(range As Excel.Range, currentExcelBorderEnumItem As Excel.XlBordersIndex, cell As Cell, currentPowerpointBorderEnumItem As PpBorderType, log As AltaVel.HSLogger)
        Try
            Dim modified As Boolean = False
            ' Each intermediate COM object gets its own variable so it can be released explicitly
            ' after use, instead of staying referenced through an unnamed temporary.
            Dim cellBorders As PowerPoint.Borders = cell.Borders
            Dim cellBorder As PowerPoint.LineFormat = cellBorders(currentPowerpointBorderEnumItem)
            Dim rangeDisplayFormat As Excel.DisplayFormat = range.DisplayFormat
            Dim displayBorders As Excel.Borders = rangeDisplayFormat.Borders
            Dim displayBorder As Excel.Border = displayBorders(currentExcelBorderEnumItem)
            Dim xStyle As Excel.XlLineStyle = CType(displayBorder.LineStyle, Excel.XlLineStyle)
            Dim rangeBorders As Excel.Borders = range.Borders
            Dim rangeBorder As Excel.Border = rangeBorders(currentExcelBorderEnumItem)
            Dim rStyle As Excel.XlLineStyle = CType(rangeBorder.LineStyle, Excel.XlLineStyle)
            Dim borderColor As PowerPoint.ColorFormat = cellBorder.ForeColor

            ' DisplayFormat includes conditional formatting and range.Borders does not, so unequal
            ' colours mean a conditional format recoloured this edge. Both values are compared as
            ' integer RGB.
            If CInt(displayBorder.Color) <> CInt(rangeBorder.Color) Then
                borderColor.RGB = CInt(displayBorder.Color)
                modified = True
            End If

            ' Only a conditionally changed line style is translated. A conditional format that
            ' leaves the style alone keeps the cell's existing dash settings.
            If xStyle <> rStyle Then
                modified = True
                Dim pcbDashStyle As Integer = CInt(range.DisplayFormat.Borders(currentExcelBorderEnumItem).LineStyle)
                Select Case True
                    Case pcbDashStyle = Excel.XlLineStyle.xlLineStyleNone
                        cellBorder.Visible = MsoTriState.msoFalse
                        cellBorder.Transparency = 1
                        ' Clearing the flag stops the block at the end of the method from making
                        ' the border visible and opaque again, which would undo the hiding done
                        ' just above.
                        modified = False
                    Case pcbDashStyle = Excel.XlLineStyle.xlDash
                        cellBorder.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineDash
                    Case pcbDashStyle = Excel.XlLineStyle.xlDot
                        cellBorder.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineRoundDot
                    ' Excel's double line has no dash equivalent. It becomes a solid dash with the
                    ' thin-thin compound style, so two parallel lines are drawn.
                    Case pcbDashStyle = Excel.XlLineStyle.xlDouble
                        cellBorder.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineSolid
                        cellBorder.Style = Microsoft.Office.Core.MsoLineStyle.msoLineThinThin
                    Case pcbDashStyle = Excel.XlLineStyle.xlDashDot
                        cellBorder.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineDashDot
                    Case pcbDashStyle = Excel.XlLineStyle.xlDashDotDot
                        cellBorder.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineDashDotDot
                    Case pcbDashStyle = Excel.XlLineStyle.xlSlantDashDot
                        cellBorder.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineLongDashDot
                    ' A continuous line only needs to be shown. Its colour was already handled by
                    ' the comparison above.
                    Case pcbDashStyle = Excel.XlLineStyle.xlContinuous
                        cellBorder.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                End Select

            End If

            ' Reached when the colour changed or a visible style was applied. Transparency 0
            ' undoes any earlier hide, which set Transparency to 1.
            If modified Then
                cellBorder.Visible = MsoTriState.msoTrue
                cellBorder.Transparency = 0
            End If

            MarshalHelper.Release(cellBorders)
            MarshalHelper.Release(cellBorder)
            MarshalHelper.Release(borderColor)
            MarshalHelper.Release(rangeDisplayFormat)
            MarshalHelper.Release(displayBorders)
            MarshalHelper.Release(displayBorder)
            MarshalHelper.Release(xStyle)
            MarshalHelper.Release(rangeBorders)
            MarshalHelper.Release(rangeBorder)
            MarshalHelper.Release(rStyle)
            cellBorders = Nothing
            cellBorder = Nothing
            borderColor = Nothing
            rangeDisplayFormat = Nothing
            displayBorders = Nothing
            displayBorder = Nothing
            xStyle = Nothing
            rangeBorders = Nothing
            rangeBorder = Nothing
            rStyle = Nothing
        Catch ex As Exception
            ' The error is logged with the shape name and the A1 address of the source range and
            ' then swallowed, so a failing edge does not stop the caller from processing the
            ' remaining edges or cells.
            log.Log(New LogEntry(LoggingEventType.Exception,
                                 New JSONLogEntryException("Error setting cell borders",
                                                           ex, New Object() {"Name", Shape.Name, "SourceAddress", range.Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1)}).Serialize(), ex))
        End Try
    End Sub

    ''' <summary>
    ''' Copies Excel alignment to a text frame without comparing against base formatting.
    ''' Paragraphs(-1, -1) selects every paragraph, so the horizontal alignment applies to all the
    ''' text. Horizontal values with no PowerPoint match, such as general or fill, fall back to left
    ''' alignment.
    ''' </summary>
    Private Sub AssignTextAlignment(horizontal As Excel.XlHAlign, vertical As Excel.XlVAlign, tf As TextFrame)
        Dim frameTextRange As PowerPoint.TextRange = tf.TextRange
        Dim paragraphs As PowerPoint.TextRange = frameTextRange.Paragraphs(-1, -1)
        Dim paragraphsFormat As PowerPoint.ParagraphFormat = paragraphs.ParagraphFormat

        Select Case CLng(horizontal)
            Case Excel.XlHAlign.xlHAlignLeft
                paragraphsFormat.Alignment = PpParagraphAlignment.ppAlignLeft
            Case Excel.XlHAlign.xlHAlignCenter
                paragraphsFormat.Alignment = PpParagraphAlignment.ppAlignCenter
            Case Excel.XlHAlign.xlHAlignRight
                paragraphsFormat.Alignment = PpParagraphAlignment.ppAlignRight
            Case Excel.XlHAlign.xlHAlignDistributed
                paragraphsFormat.Alignment = PpParagraphAlignment.ppAlignDistribute
            Case Excel.XlHAlign.xlHAlignJustify
                paragraphsFormat.Alignment = PpParagraphAlignment.ppAlignJustify
            Case Else
                paragraphsFormat.Alignment = PpParagraphAlignment.ppAlignLeft
        End Select

        ' Vertical values outside top, center and bottom, such as justify or distributed, match no
        ' case and leave the frame's current anchor unchanged.
        Select Case CLng(vertical)
            Case Excel.XlVAlign.xlVAlignTop
                tf.VerticalAnchor = Microsoft.Office.Core.MsoVerticalAnchor.msoAnchorTop
            Case Excel.XlVAlign.xlVAlignCenter
                tf.VerticalAnchor = Microsoft.Office.Core.MsoVerticalAnchor.msoAnchorMiddle
            Case Excel.XlVAlign.xlVAlignBottom
                tf.VerticalAnchor = Microsoft.Office.Core.MsoVerticalAnchor.msoAnchorBottom
        End Select

        MarshalHelper.Release(frameTextRange)
        MarshalHelper.Release(paragraphs)
        MarshalHelper.Release(paragraphsFormat)
        frameTextRange = Nothing
        paragraphs = Nothing
        paragraphsFormat = Nothing
    End Sub

    ''' <summary>
    ''' Transfers conditionally applied formatting from a range to a whole shape. The font is
    ''' handled first. The outline, in its own Try, is handled next. The solid or gradient fill, in
    ''' another Try, comes last. Because the inner Try blocks are separate, a failure in the outline
    ''' or gradient is logged and the remaining steps still run. When the range has no format
    ''' conditions, the method does nothing.
    ''' </summary>
    Private Sub ApplyExcelConditionalFormatToPowerpointShape(range As Excel.Range, shape As Shape, log As AltaVel.HSLogger)
        If Not IsNothing(range.FormatConditions) Then
            If range.FormatConditions.Count > 0 Then
                Dim rangeDisplayFormat As Excel.DisplayFormat = range.DisplayFormat
                Dim shapeLine As PowerPoint.LineFormat = shape.Line
                Dim displayBorders As Excel.Borders = rangeDisplayFormat.Borders
                Dim rangeBorders As Excel.Borders = range.Borders
                Dim displayBorder As Excel.Border = displayBorders(Excel.XlBordersIndex.xlEdgeLeft)
                Dim rangeBorder As Excel.Border = rangeBorders(Excel.XlBordersIndex.xlEdgeLeft)
                Dim shapeFill As PowerPoint.FillFormat = shape.Fill
                Dim fillColor As PowerPoint.ColorFormat = shapeFill.ForeColor
                Dim displayInterior As Excel.Interior = rangeDisplayFormat.Interior
                Dim rangeInterior As Excel.Interior = range.Interior
                ' List-object formatting is stripped before any display-versus-base comparison is
                ' made, and the returned settings are passed back in the Finally block. The table
                ' style is therefore restored even when a later step throws inside the Try.
                Dim userSettings As Dictionary(Of String, String) = ListObjectFunctions.ClearListobjectFormatting(range, log)
                Try
                    If shape.HasTextFrame = MsoTriState.msoTrue Then
                        Dim displayFont As Excel.Font = rangeDisplayFormat.Font
                        Dim rangeFont As Excel.Font = range.Font
                        Dim shapeTextFrame As TextFrame = shape.TextFrame
                        Dim shapeTextRange As PowerPoint.TextRange = shapeTextFrame.TextRange
                        Dim shapeFont As PowerPoint.Font = shapeTextRange.Font
                        ' Font work is delegated, passing both the base and the displayed fonts so
                        ' only conditionally changed attributes reach the shape's text.
                        ApplyConditionalFontFormatting(shapeFont, rangeFont, displayFont)
                        MarshalHelper.Release(rangeFont)
                        MarshalHelper.Release(displayFont)
                        MarshalHelper.Release(shapeTextFrame)
                        MarshalHelper.Release(shapeTextRange)
                        MarshalHelper.Release(shapeFont)
                    End If

                    Try
                        ' Only the left edge is compared to decide whether the outline changed;
                        ' colour and weight below are read from that edge, and dash from the
                        ' whole Borders collection.
                        If CInt(displayBorder.LineStyle) <> CInt(rangeBorder.LineStyle) Then
                            ' A displayed style of none hides the outline. Any other style shows
                            ' it and copies the displayed colour to both line colours. The weight
                            ' and dash then follow.
                            Select Case CInt(displayBorder.LineStyle)
                                Case Excel.XlLineStyle.xlLineStyleNone
                                    shapeLine.Visible = MsoTriState.msoFalse
                                Case Else
                                    shapeLine.Visible = MsoTriState.msoTrue
                                    Dim lineForeColor As PowerPoint.ColorFormat = shapeLine.ForeColor
                                    Dim lineBackColor As PowerPoint.ColorFormat = shapeLine.BackColor
                                    lineForeColor.RGB = CInt(displayBorder.Color)
                                    lineBackColor.RGB = CInt(displayBorder.Color)
                                    MarshalHelper.Release(lineForeColor)
                                    MarshalHelper.Release(lineBackColor)
                                    ' Excel's four named weights become fixed point widths. For
                                    ' example, xlMedium gives a 3-point outline and xlHairline
                                    ' gives 1 point. Any other weight value keeps the current
                                    ' width.
                                    Select Case CType(displayBorder.Weight, Excel.XlBorderWeight)
                                        Case Excel.XlBorderWeight.xlThick
                                            shapeLine.Weight = 4
                                        Case Excel.XlBorderWeight.xlHairline
                                            shapeLine.Weight = 1
                                        Case Excel.XlBorderWeight.xlMedium
                                            shapeLine.Weight = 3
                                        Case Excel.XlBorderWeight.xlThin
                                            shapeLine.Weight = 2
                                    End Select
                                    ' Borders.LineStyle on the whole collection returns Null when
                                    ' the edges differ. IsNumeric filters that out, so dash
                                    ' mapping only happens when every edge shares one style.
                                    If IsNumeric(displayBorders.LineStyle) Then
                                        Select Case CLng(displayBorders.LineStyle)
                                            Case Excel.XlLineStyle.xlDash
                                                shapeLine.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
                                                shapeLine.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineDash
                                            Case Excel.XlLineStyle.xlDashDotDot
                                                shapeLine.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
                                                shapeLine.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineDashDotDot
                                            Case Excel.XlLineStyle.xlDashDot
                                                shapeLine.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
                                                shapeLine.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineDashDot
                                            Case Excel.XlLineStyle.xlLineStyleNone
                                                shapeLine.Weight = 0
                                            Case Excel.XlLineStyle.xlContinuous
                                                shapeLine.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
                                            Case Excel.XlLineStyle.xlDot
                                                shapeLine.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
                                                shapeLine.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineRoundDot
                                            ' As in the cell-border routine, double becomes
                                            ' PowerPoint's thin-thin compound line.
                                            Case Excel.XlLineStyle.xlDouble
                                                shapeLine.Style = Microsoft.Office.Core.MsoLineStyle.msoLineThinThin
                                            Case Excel.XlLineStyle.xlSlantDashDot
                                                shapeLine.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
                                                shapeLine.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineSysDashDot
                                        End Select
                                    End If
                            End Select
                        End If
                    Catch ex As Exception
                        log.Log(New LogEntry(LoggingEventType.Exception,
                                             New JSONLogEntryException("Error setting line visibility",
                                                                       ex, New Object() {"Name", shape.Name}).Serialize(), ex))
                    End Try

                    ' With no gradient, a solid fill is copied only when the displayed interior
                    ' colour differs from the base colour. Otherwise the shape keeps its fill.
                    If rangeDisplayFormat.Interior.Gradient Is Nothing Then
                        If CInt(displayInterior.Color) <> CInt(rangeInterior.Color) Then
                            fillColor.RGB = CInt(displayInterior.Color)
                        End If
                    Else
                        Try
                            Dim colorStops As Excel.ColorStops = Nothing
                            Dim gradientStops As Microsoft.Office.Core.GradientStops = shapeFill.GradientStops

                            ' Only linear and rectangular gradient patterns are translated. Any
                            ' other pattern inserts no stops, but the deletion loop below still
                            ' runs on whatever stops the fill already has.
                            Select Case CType(displayInterior.Pattern, Excel.XlPattern)
                                Case Excel.XlPattern.xlPatternLinearGradient
                                    Dim linearGradient As Excel.LinearGradient = CType(displayInterior.Gradient, Excel.LinearGradient)

                                    colorStops = linearGradient.ColorStops

                                    ' Starts a horizontal two-colour gradient so the fill has
                                    ' gradient stops. The Excel stops are then inserted in
                                    ' ascending index order, and the angle is taken from the
                                    ' gradient's Degree.
                                    shapeFill.TwoColorGradient(Microsoft.Office.Core.MsoGradientStyle.msoGradientHorizontal, 1)
                                    For i As Integer = 1 To colorStops.Count
                                        Dim colorStop As Excel.ColorStop = colorStops.Item(i)
                                        gradientStops.Insert(CInt(colorStop.Color), CSng(colorStop.Position))
                                        MarshalHelper.Release(colorStop)
                                        colorStop = Nothing
                                    Next i
                                    shapeFill.GradientAngle = CSng(CType(displayInterior.Gradient, Excel.LinearGradient).Degree)
                                    MarshalHelper.Release(linearGradient)
                                    linearGradient = Nothing
                                Case Excel.XlPattern.xlPatternRectangularGradient
                                    Dim rectangularGradient As Excel.RectangularGradient = CType(displayInterior.Gradient, Excel.RectangularGradient)
                                    colorStops = rectangularGradient.ColorStops
                                    ' A left boundary of 0.5 is treated as a centred rectangle,
                                    ' which gives PowerPoint's from-center style.
                                    If CType(displayInterior.Gradient, Excel.RectangularGradient).RectangleLeft = 0.5 Then
                                        shapeFill.TwoColorGradient(Microsoft.Office.Core.MsoGradientStyle.msoGradientFromCenter, 1)
                                    Else
                                        ' The four boundaries are concatenated as text and matched
                                        ' against fixed patterns. For example, top 0, bottom 0,
                                        ' left 1 and right 1 give "0011", which selects
                                        ' from-corner variant 2. Fractional boundaries produce
                                        ' strings matching no case, so no TwoColorGradient call is
                                        ' made.
                                        Dim rectangleBoundaries As String = rectangularGradient.RectangleTop.ToString & rectangularGradient.RectangleBottom.ToString &
                                                                            rectangularGradient.RectangleLeft.ToString & rectangularGradient.RectangleRight.ToString
                                        Select Case rectangleBoundaries
                                            Case "0000"
                                                shapeFill.TwoColorGradient(Microsoft.Office.Core.MsoGradientStyle.msoGradientFromCorner, 1)
                                            Case "0011"
                                                shapeFill.TwoColorGradient(Microsoft.Office.Core.MsoGradientStyle.msoGradientFromCorner, 2)
                                            Case "1100"
                                                shapeFill.TwoColorGradient(Microsoft.Office.Core.MsoGradientStyle.msoGradientFromCorner, 3)
                                            Case "1111"
                                                shapeFill.TwoColorGradient(Microsoft.Office.Core.MsoGradientStyle.msoGradientFromCorner, 4)
                                        End Select
                                    End If
                                    ' Rectangular gradients insert their stops from the last index
                                    ' to the first, the reverse of the linear case.
                                    For i As Integer = colorStops.Count To 1 Step -1
                                        Dim colorStop As Excel.ColorStop = colorStops.Item(i)
                                        gradientStops.Insert(CInt(colorStop.Color), CSng(colorStop.Position))
                                        MarshalHelper.Release(colorStop)
                                        colorStop = Nothing
                                    Next i
                                    MarshalHelper.Release(rectangularGradient)
                                    rectangularGradient = Nothing
                            End Select
                            ' The stop at index 1 is deleted twice, removing two stops from the
                            ' front of the collection after the copied stops were inserted. The
                            ' fill is left with the stops added above rather than the default
                            ' pair.
                            For e As Integer = 1 To 2
                                gradientStops.Delete(1)
                            Next
                            MarshalHelper.Release(colorStops)
                            MarshalHelper.Release(gradientStops)
                            colorStops = Nothing
                            gradientStops = Nothing
                        Catch ex As Exception
                            ' A gradient failure is logged under the shape name only. Outline and
                            ' font changes made earlier remain applied.
                            log.Log(New LogEntry(LoggingEventType.Exception,
                                                 New JSONLogEntryException("Error applying color gradient",
                                                                           ex, New Object() {"Name", shape.Name}).Serialize(), ex))
                        End Try
                    End If

                    MarshalHelper.Release(rangeDisplayFormat)
                    MarshalHelper.Release(shapeLine)
                    MarshalHelper.Release(displayBorders)
                    MarshalHelper.Release(displayBorder)
                    MarshalHelper.Release(rangeBorders)
                    MarshalHelper.Release(rangeBorder)
                    MarshalHelper.Release(shapeFill)
                    MarshalHelper.Release(fillColor)
                    MarshalHelper.Release(displayInterior)
                    MarshalHelper.Release(rangeInterior)
                Catch ex As Exception
                    ' This catch covers the font step and everything not handled by the inner Try
                    ' blocks. Processing ends for this shape, and the Finally still restores the
                    ' list-object formatting.
                    log.Log(New LogEntry(LoggingEventType.Exception,
                                         New JSONLogEntryException("Error applying format from Excel to PPT Shape",
                                                                   ex, New Object() {"Name", shape.Name, "SourceAddress", range.Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1)}).Serialize(), ex))
                Finally
                    ListObjectFunctions.ReapplyListobjectFormatting(range, userSettings, log)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares each font attribute of the base range font with the displayed font and copies only
    ''' those that differ. When the base font attribute is Null, which Excel returns for a range
    ''' with mixed formatting, that attribute is skipped.
    ''' </summary>
    Private Sub ApplyConditionalFontFormatting(ByRef shapeFont As PowerPoint.Font, ByRef rangeFont As Excel.Font, dfFont As Excel.Font)
        Dim fontColor As PowerPoint.ColorFormat = shapeFont.Color
        If Not IsDBNull(rangeFont.Color) Then
            If CInt(dfFont.Color) <> CInt(rangeFont.Color) Then
                fontColor.RGB = CInt(dfFont.Color)
            End If
        End If
        MarshalHelper.Release(fontColor)
        If Not IsDBNull(rangeFont.Bold) Then
            ' Excel returns Boolean True for bold, and CInt(True) is -1 in Visual Basic. That
            ' equals msoTrue, so the CType to MsoTriState maps directly. The same holds for italic
            ' and shadow.
            If CInt(dfFont.Bold) <> CInt(rangeFont.Bold) Then
                shapeFont.Bold = CType(dfFont.Bold, MsoTriState)
            End If
        End If
        If Not IsDBNull(rangeFont.Italic) Then
            If CInt(dfFont.Italic) <> CInt(rangeFont.Italic) Then
                shapeFont.Italic = CType(dfFont.Italic, MsoTriState)
            End If
        End If
        If Not IsDBNull(rangeFont.Shadow) Then
            If CInt(dfFont.Shadow) <> CInt(rangeFont.Shadow) Then
                shapeFont.Shadow = CType(dfFont.Shadow, MsoTriState)
            End If
        End If
        If Not IsDBNull(rangeFont.Underline) Then
            If CInt(dfFont.Underline) <> CInt(rangeFont.Underline) Then
                ' PowerPoint's underline is on or off only. Every Excel underline style other than
                ' none, such as double or single-accounting, becomes a plain underline.
                Select Case CType(dfFont.Underline, Excel.XlUnderlineStyle)
                    Case Excel.XlUnderlineStyle.xlUnderlineStyleNone
                        shapeFont.Underline = MsoTriState.msoFalse
                    Case Else
                        shapeFont.Underline = MsoTriState.msoTrue
                End Select
            End If
        End If
    End Sub

End Class
