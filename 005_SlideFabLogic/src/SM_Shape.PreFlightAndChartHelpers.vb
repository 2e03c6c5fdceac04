' Runs pre-export checks for a shape and provides chart and formatting helpers that move data
' labels, copy chart data and carry Excel formatting onto PowerPoint objects. PreFlight resolves
' the shape's source, condition and scale addresses against the workbook and returns a PF_Shape
' that records range values, Excel error codes and any problems found for the shape's export mode.
' The two label routines reorder data-label captions after chart points or series have been
' reordered, and only touch series on the given axis group. WriteChartDataToSheetAndGetRange
' copies a workbook range onto the chart's data sheet at the same address, and the Apply… routines
' copy font, fill, line, border and interior settings property by property.
Option Explicit On

Imports System.Runtime.InteropServices
Imports GarveVio
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.PowerPoint.PpPlaceholderType
Partial Public Class SM_Shape

    ''' <summary>
    ''' Moves captions between the points of each series on axis group ag, where sortArray(i) names
    ''' the old zero-based point whose caption point i+1 should now show and a negative entry leaves
    ''' the point without a label. With sortArray {2, 0, 1}, point 1 takes old point 3's caption,
    ''' point 2 takes old point 1's and point 3 takes old point 2's.
    ''' </summary>
    Private Sub SwapDataLabelsWithinSeries(ByRef pptChart As PowerPoint.Chart, sortArray() As Int32, ag As Excel.XlAxisGroup)
        For pptChart_seriesCounter As Int32 = 1 To pptChart.FullSeriesCollection.count
            ' A fresh buffer for each series, so captions never carry over from the previous
            ' series; points without a label leave their entry Nothing.
            Dim dataLabels(sortArray.Count - 1) As String
            With CType(pptChart.FullSeriesCollection(pptChart_seriesCounter), PowerPoint.Series)
                If .AxisGroup = CInt(ag) Then
                    ' Every caption is read before any is written, because writing in place would
                    ' overwrite captions that later points still need to read.
                    For pointCounter As Int32 = 1 To .Points.Count
                        With CType(.Points(pointCounter), PowerPoint.Point)
                            If .HasDataLabel Then dataLabels(pointCounter - 1) = .DataLabel.Caption
                        End With
                    Next
                    For pointCounter As Int32 = 1 To .Points.Count
                        With CType(.Points(pointCounter), PowerPoint.Point)
                            ' A missing or empty source caption removes the label rather than
                            ' leaving a stale one behind.
                            If sortArray(pointCounter - 1) >= 0 AndAlso Not String.IsNullOrEmpty(dataLabels(sortArray(pointCounter - 1))) Then
                                If Not .HasDataLabel Then
                                    .ApplyDataLabels()
                                End If
                                .DataLabel.Caption = dataLabels(sortArray(pointCounter - 1))
                            Else
                                If .HasDataLabel Then .DataLabel.Delete()
                            End If
                        End With
                    Next
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Swaps captions between series i+1 and sortArray(i)+1, point by point, when both series are
    ''' on axis group ag. The i &lt; sortArray(i) test visits each pair once from its lower index:
    ''' with {2, 1, 0}, i=0 swaps series 1 and 3, i=1 maps to itself and i=2 is skipped, so the pair
    ''' is not swapped back.
    ''' </summary>
    Public Sub SwapDataLabelsBetweenSeries(ByRef pptChart As PowerPoint.Chart, sortArray() As Int32, ag As Excel.XlAxisGroup)
        For seriesIndexNr As Int32 = 0 To sortArray.Count - 1
            If seriesIndexNr < sortArray(seriesIndexNr) Then
                Dim firstSeries As PowerPoint.Series = CType(pptChart.FullSeriesCollection(seriesIndexNr + 1), PowerPoint.Series)
                Dim secondSeries As PowerPoint.Series = CType(pptChart.FullSeriesCollection(sortArray(seriesIndexNr) + 1), PowerPoint.Series)
                If firstSeries.AxisGroup = CInt(ag) AndAlso secondSeries.AxisGroup = CInt(ag) Then
                    ' The point count comes from the first series, and each point of the second
                    ' series is matched by the same position.
                    For pointCounter As Int32 = 1 To firstSeries.Points.Count
                        Dim firstPoint As PowerPoint.Point = CType(firstSeries.Points(pointCounter), PowerPoint.Point)
                        Dim secondPoint As PowerPoint.Point = CType(secondSeries.Points(pointCounter), PowerPoint.Point)
                        If firstPoint.HasDataLabel Then
                            If secondPoint.HasDataLabel Then
                                Dim backupCaption As String = firstPoint.DataLabel.Caption
                                firstPoint.DataLabel.Caption = secondPoint.DataLabel.Caption
                                secondPoint.DataLabel.Caption = backupCaption
                            Else
                                secondPoint.ApplyDataLabels()
                                secondPoint.DataLabel.Caption = firstPoint.DataLabel.Caption
                                firstPoint.DataLabel.Delete()
                            End If
                        Else
                            If secondPoint.HasDataLabel Then
                                firstPoint.ApplyDataLabels()
                                firstPoint.DataLabel.Caption = secondPoint.DataLabel.Caption
                                secondPoint.DataLabel.Delete()
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Builds the PF_Shape report without changing the slide. It first records the source and
    ''' condition ranges, then decides whether the shape is in scope. If there is no condition or
    ''' the condition holds, it checks the requirements of the export mode and, when scaling
    ''' applies, the scale ranges.
    ''' </summary>
    Public Function PreFlight(ByRef wb As Excel.Workbook, PFSlide As PF_Slide) As PF_Shape
        Dim sourceRange As Excel.Range = Nothing
        Dim conditionRange As Excel.Range = Nothing
        Dim hasValidRangeForExcelChart = False
        sourceRange = GetRangeFromString(wb, Me.SourceAddress)
        conditionRange = GetRangeFromString(wb, Me.ConditionAddress)
        Dim PF = New PF_Shape(PFSlide, Shape.Id) With {.ExportMode = ExportMode, .HasChart = CBool(Me.Shape.HasChart), .HasTable = CBool(Me.Shape.HasTable), .HasTextFrame = CBool(Me.Shape.HasTextFrame)}
        If Not IsNothing(sourceRange) Then
            PF.SourceRangeAddressA1 = GetNameOrElseAddressForRange(sourceRange, Me.Slide.Presentation.VM.AM.IsAtLeastOffice365or2019, True)
            ' For a single cell, an Int32 Value2 is taken as an Excel error code and turned into
            ' its name for both Value2 and Value. Otherwise both values are kept as text.
            If sourceRange.Cells.Count = 1 Then
                PF.SourceRangeError = TypeOf sourceRange.Value2 Is Int32
                If PF.SourceRangeError Then
                    PF.SourceRangeValue2 = GetFormulaErrorName(CInt(sourceRange.Value2))
                    PF.SourceRangeValue = GetFormulaErrorName(CInt(sourceRange.Value))
                Else
                    PF.SourceRangeValue2 = CStr(sourceRange.Value2)
                    PF.SourceRangeValue = CStr(sourceRange.Value)
                End If
                ' An empty cell counts as empty only when it has no formula, so a formula that
                ' returns nothing is not reported as empty. The non-short-circuit And evaluates
                ' both sides.
                PF.SourceRangeIsEmpty = (sourceRange.Value2 = Nothing) And Not sourceRange.HasFormula
            Else
                ' For a multi-cell range, the values are scanned and the scan stops at the first
                ' Int32 error. If no cell holds an error, the flag ends False from the last value
                ' checked.
                PF.SourceRangeValues2 = GetValue2Array(sourceRange)
                For Each value As Object In PF.SourceRangeValues2
                    PF.SourceRangeError = TypeOf value Is Int32
                    If PF.SourceRangeError Then
                        PF.SourceRangeValue2 = GetFormulaErrorName(CInt(value))
                        Exit For
                    End If
                Next
            End If
            PF.SourceRangeAddress = CreateAddressStringFromRange(sourceRange, Me.Slide.Presentation.VM.AM.IsAtLeastOffice365or2019, True)
            ' Excel returns Null for HasFormula when only some cells hold formulas, and that mixed
            ' case is counted as having a formula.
            PF.SourceRangeHasFormula = (IsDBNull(sourceRange.HasFormula) OrElse sourceRange.HasFormula)
        End If
        If Not IsNothing(conditionRange) Then
            If conditionRange.Cells.Count = 1 Then
                PF.ConditionRangeError = TypeOf conditionRange.Value2 Is Int32
                If PF.ConditionRangeError Then
                    PF.ConditionRangeValue = GetFormulaErrorName(CInt(conditionRange.Value2))
                Else
                    PF.ConditionRangeValue = CStr(conditionRange.Value2)
                    ' The condition is fulfilled when the cell holds Boolean True or text equal to
                    ' "1", so a cell with 2 or "TRUE" as text does not fulfil it. This flag is
                    ' never set when the condition cell holds an error.
                    PF.ConditionRangeFulfilled = (True.Equals(conditionRange.Value) OrElse CStr(conditionRange.Value) = "1")
                End If
                PF.ConditionRangeAddress = CreateAddressStringFromRange(conditionRange, Me.Slide.Presentation.VM.AM.IsAtLeastOffice365or2019, False)
                PF.ConditionRangeHasFormula = conditionRange.HasFormula
                PF.ConditionRangeIsEmpty = (conditionRange.Value2 = Nothing) And Not conditionRange.HasFormula
            End If
        End If
        ' A shape is in scope when it has a source or condition address, exports an Excel chart,
        ' or is a linked element whose link is to be broken.
        PF.InScope = (Me.SourceAddress <> Nothing) OrElse
         (Me.ConditionAddress <> Nothing) OrElse
         Me.ExportMode = SM_ExportMode.ExcelChart OrElse
         (Me.ExportMode = SM_ExportMode.LinkedElement AndAlso Me.BreakLink AndAlso IsLinkedElement(Me.Shape))
        ' These two modes may proceed without a source range, because they take the chart or the
        ' linked element itself.
        If Me.ExportMode = SM_ExportMode.ExcelChart OrElse
         (Me.ExportMode = SM_ExportMode.LinkedElement AndAlso Me.BreakLink AndAlso IsLinkedElement(Me.Shape)) Then
            hasValidRangeForExcelChart = True
        End If
        ' Mode and scale checks run only when there is no condition range or the condition is
        ' fulfilled, using the same True or "1" test as above.
        If IsNothing(conditionRange) OrElse True.Equals(conditionRange.Value) OrElse CStr(conditionRange.Value) = "1" Then
            If IsNothing(sourceRange) AndAlso Not hasValidRangeForExcelChart Then
                ' A missing source range is flagged as corrupted only when scaling is off.
                PF.ErrorSourceRangeCorrupted = Not Me.EnableScaling
            Else
                ' Inside this branch, sourceRange can be Nothing only for the ExcelChart and
                ' LinkedElement modes, so the Table, Filename and Shape cases may use it directly.
                Select Case ExportMode
                    Case SM_ExportMode.Picture
                        'Do nothing
                    Case SM_ExportMode.Text
                        If Not CBool(Me.Shape.HasTextFrame) Then PF.ErrorTextFrameExpected = True
                    Case SM_ExportMode.LinkedElement
                        If Me.Shape.HasChart Then
                            Dim pptChart As PowerPoint.Chart = Me.Shape.Chart
                            Dim pptChartData As PowerPoint.ChartData = pptChart.ChartData
                            If BreakLink AndAlso pptChartData.IsLinked Then
                                If Not Shape.LinkFormat.SourceFullName = "NULL" Then
                                    'Do nothing
                                End If
                            End If
                            ' The chart and its ChartData are released here so that the COM
                            ' references taken in this branch do not outlive the check.
                            MarshalHelper.Release(pptChartData)
                            MarshalHelper.Release(pptChart)
                        Else
                            PF.ErrorIncorrectExportMode = True
                        End If
                    Case SM_ExportMode.Chart
                        If Not CBool(Me.Shape.HasChart) Then PF.ErrorIncorrectExportMode = True
                    Case SM_ExportMode.Table
                        Dim rangeRows As Excel.Range = sourceRange.Rows
                        Dim rangeColumns As Excel.Range = sourceRange.Columns
                        Dim rowsCount = rangeRows.Count
                        Dim columnsCount = rangeColumns.Count
                        Dim pptTable = Shape.Table
                    Case SM_ExportMode.Filename
                        'raise error, if file not found
                        Dim fn As String = CStr(CType(sourceRange.Cells(1, 1), Excel.Range).Value2)
                        ' The file name is tried as given and then relative to the workbook's
                        ' folder. For example, "logo.png" passes if it exists in the folder that
                        ' holds the workbook.
                        PF.ErrorFileNotFound = Not System.IO.File.Exists(fn) AndAlso Not System.IO.File.Exists(IO.Path.Combine(wb.Path, fn))
                    Case SM_ExportMode.Shape
                        ' Any failure while resolving the shape name is reported as a missing
                        ' shape rather than ending the preflight.
                        Try
                            PF.ErrorShapeNotFound = IsNothing(GetShapeFromString(wb, CStr(CType(sourceRange.Cells(1, 1), Excel.Range).Value2)))
                        Catch cex As COMException
                            PF.ErrorShapeNotFound = True
                        Catch ex As Exception
                            PF.ErrorShapeNotFound = True
                        End Try
                    Case SM_ExportMode.ExcelChart
                        ' For an Excel chart, the chart is looked up from the source address
                        ' itself rather than from a cell's value.
                        PF.ErrorChartNotFound = IsNothing(GetChartFromString(wb, Me.SourceAddress))
                    Case Else
                End Select

            End If
            ' The scale checks sit outside the source-range branch, so they also run when the
            ' source range is missing. Each axis is reported either as empty or, when it has a
            ' value, as numeric or not.
            If Me.EnableScaling AndAlso ScalingApplicable(Me.ExportMode) Then
                Dim scaleXRange As Excel.Range = Nothing
                Dim scaleYRange As Excel.Range = Nothing
                scaleXRange = GetRangeFromString(wb, Me.ScaleXAddress)
                scaleYRange = GetRangeFromString(wb, Me.ScaleYAddress)
                PF.ScaleXRangeAddress = Me.ScaleXAddress
                PF.ScaleYRangeAddress = Me.ScaleYAddress
                If RangeIsEmpty(scaleXRange) Then
                    PF.ScaleXRangeIsEmpty = True
                Else
                    PF.ScaleXRangeIsNotNumeric = Not IsNumeric(scaleXRange.Value)
                End If
                If RangeIsEmpty(scaleYRange) Then
                    PF.ScaleYRangeIsEmpty = True
                Else
                    PF.ScaleYRangeIsNotNumeric = Not IsNumeric(scaleYRange.Value)
                End If
            End If
        End If
        Return PF
    End Function

    ''' <summary>
    ''' Copies the values of the range named in formulaPart onto pptWS at the same A1 address and
    ''' returns that target range. It returns Nothing when the text is empty or does not resolve to
    ''' a range.
    ''' </summary>
    Public Function WriteChartDataToSheetAndGetRange(ByRef wb As Excel.Workbook, ByRef pptWS As Excel.Worksheet, formulaPart As String, log As AltaVel.HSLogger) As Excel.Range
        Dim rangeToReturn As Excel.Range = Nothing
        ' One leading "(" or "{" and one trailing ")" or "}" are removed after trimming, so
        ' "(Sheet1!$A$1:$B$3)" becomes "Sheet1!$A$1:$B$3".
        If formulaPart.Trim.StartsWith("(") Or formulaPart.Trim.StartsWith("{") Then
            formulaPart = formulaPart.Trim.Substring(1)
        End If
        If formulaPart.Trim.EndsWith(")") Or formulaPart.Trim.EndsWith("}") Then
            formulaPart = formulaPart.Trim.Substring(0, formulaPart.Trim.Length - 1)
        End If
        If formulaPart.Length > 0 Then
            Dim sourceRange As Excel.Range = GetRangeFromString(wb, formulaPart)
            If Not IsNothing(sourceRange) Then
                Dim xlsSourceWorksheet As Excel.Worksheet = sourceRange.Worksheet
                ' Only the address is reused on the chart sheet, so the data lands at the same
                ' cells as in the source, without the sheet name.
                Dim sourceRangeAddress As String = sourceRange.Address(, , Excel.XlReferenceStyle.xlA1)
                Try
                    Dim pptWorksheet As Excel.Worksheet = pptWS
                    ' The copy is retried through ReTryUntilSuccess with the log and the arguments
                    ' 0 and 10. COM failures are logged with the formula part instead of being
                    ' rethrown.
                    MiscFunctions.ReTryUntilSuccess(Sub()
                                                        rangeToReturn = pptWorksheet.Range(sourceRangeAddress)
                                                        rangeToReturn.Value = sourceRange.Value
                                                    End Sub, log, 0, 10)
                Catch cex As COMException
                    log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error writing chart data range to chart data worksheet", cex, "FormulaPart", formulaPart).Serialize, cex))
                Catch ex As Exception
                    log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error writing chart data range to chart data worksheet", ex, "FormulaPart", formulaPart).Serialize, ex))
                Finally
                    ' The source worksheet reference is released even when the copy fails.
                    MarshalHelper.Release(xlsSourceWorksheet)
                    xlsSourceWorksheet = Nothing
                End Try
            End If
        End If
        Return rangeToReturn
    End Function

    ''' <summary>
    ''' Copies the font size from the original Excel shape's text onto the target shape. Through the
    ''' ByRef parameter, it also reports whether the original has text.
    ''' </summary>
    Private Sub SetIndirectShapeFontSize(ByRef xlsShapeOriginal As Excel.Shape, ByRef xlsShape As Excel.Shape, ByRef xlsshape_hasText As MsoTriState)
        Dim originalTextFrame As Excel.TextFrame2 = xlsShapeOriginal.TextFrame2
        ' CInt(True) is -1, which equals msoTrue, and CInt(False) is 0, which equals msoFalse, so
        ' the Boolean maps directly onto the tri-state.
        xlsshape_hasText = CInt(Not IsNothing(originalTextFrame) AndAlso CBool(originalTextFrame.HasText))
        If xlsshape_hasText = MsoTriState.msoTrue Then
            Dim originalTextRange As TextRange2 = originalTextFrame.TextRange
            Dim originalFont As Font2 = originalTextRange.Font
            ' The size is read from the whole text range, so one value is applied to all of the
            ' target's text.
            Dim originalFontSize = originalFont.Size
            Dim targetTextFrame As Excel.TextFrame2 = xlsShape.TextFrame2
            Dim targetTextRange As TextRange2 = targetTextFrame.TextRange
            targetTextRange.Font.Size = originalFontSize
            MarshalHelper.Release(originalTextRange)
            MarshalHelper.Release(originalFont)
            MarshalHelper.Release(targetTextFrame)
            MarshalHelper.Release(targetTextRange)
            originalTextRange = Nothing
            originalFont = Nothing
            targetTextFrame = Nothing
            targetTextRange = Nothing
        End If
        ' The original text frame is released on both paths, whether or not it had text.
        MarshalHelper.Release(originalTextFrame)
    End Sub

    ''' <summary>
    ''' Copies color, color index, line style and weight from the second border onto the first, and
    ''' both are Excel borders. Color is set before ColorIndex.
    ''' </summary>
    Private Sub ApplyBordersFromExcelToPowerPoint(ByVal xlsBorder As Excel.Border, ByVal pptBorder As Excel.Border)
        With xlsBorder
            .Color = pptBorder.Color
            .ColorIndex = pptBorder.ColorIndex
            .LineStyle = pptBorder.LineStyle
            .Weight = pptBorder.Weight
        End With
    End Sub

    ''' <summary>
    ''' Only back and fore colors are copied, as RGB values. Other fill settings are left unchanged.
    ''' </summary>
    Private Sub ApplyFillFromExcelToPowerPoint(xlsFill As Excel.FillFormat, pptFill As PowerPoint.FillFormat)
        ApplyColorFormatFromExcelToPowerPoint(xlsFill.BackColor, pptFill.BackColor)
        ApplyColorFormatFromExcelToPowerPoint(xlsFill.ForeColor, pptFill.ForeColor)
    End Sub

    Private Sub ApplyColorFormatFromExcelToPowerPoint(xlsColorFormat As Excel.ColorFormat, pptColorFormat As PowerPoint.ColorFormat)
        pptColorFormat.RGB = xlsColorFormat.RGB
    End Sub

    Private Sub ApplyLineFormatFromExcelToPowerPoint(xlsLineFormat As Excel.LineFormat, pptLineFormat As PowerPoint.LineFormat)
        ' Visibility is copied along with both line colors.
        pptLineFormat.Visible = xlsLineFormat.Visible
        ApplyColorFormatFromExcelToPowerPoint(xlsLineFormat.ForeColor, pptLineFormat.ForeColor)
        ApplyColorFormatFromExcelToPowerPoint(xlsLineFormat.BackColor, pptLineFormat.BackColor)
    End Sub

    ''' <summary>
    ''' Excel font flags are converted with CInt, so True becomes -1 (msoTrue) for the PowerPoint
    ''' font.
    ''' </summary>
    Private Sub ApplyFontFromExcelToPowerPoint(ByVal xlsFont As Excel.Font, ByVal pptFont As PowerPoint.Font, Optional scaleHeight As Double = 1, Optional scaleWidth As Double = 1)
        pptFont.Bold = CInt(xlsFont.Bold)
        ApplyColorFormatFromExcelToPowerPoint(xlsFont.Color, pptFont.Color)
        pptFont.Italic = CInt(xlsFont.Italic)
        pptFont.Name = CStr(xlsFont.Name)
        pptFont.Shadow = CInt(xlsFont.Shadow)
        ' The smaller scale factor is used so that text never grows beyond the tighter dimension.
        ' For example, 12 pt with scaleHeight 0.5 and scaleWidth 0.8 becomes 6 pt.
        pptFont.Size = xlsFont.Size * Math.Min(scaleHeight, scaleWidth)
        pptFont.Subscript = CInt(xlsFont.Subscript)
        pptFont.Superscript = CInt(xlsFont.Superscript)
        pptFont.Underline = CInt(xlsFont.Underline)
    End Sub

    ''' <summary>
    ''' Copies the interior color and the invert-if-negative setting only.
    ''' </summary>
    Private Sub ApplyInteriorFromExcelToPowerPoint(ByVal xlsInterior As Excel.Interior, ByVal pptInterior As PowerPoint.Interior)
        pptInterior.Color = xlsInterior.Color
        pptInterior.InvertIfNegative = xlsInterior.InvertIfNegative
    End Sub


End Class
