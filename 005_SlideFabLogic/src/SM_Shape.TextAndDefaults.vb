' Extends SM_Shape with the steps that move Excel cell content into PowerPoint shapes, plus the
' default settings and classification checks for a shape. WriteCellTextToShape reads the displayed
' or raw text of a range's top-left cell. It passes that text to WriteTextToShape, which sets the
' text and copies per-character fonts wherever the cell's formatting is mixed. FitTextToExcelShape
' shrinks an Excel shape's font by binary search until the text fits. Long-running loops check the
' shared abort flag on Slide.Presentation.VM.AM, and every COM object taken here is released
' through MarshalHelper once it is no longer needed.
Imports System.Runtime.InteropServices
Imports GarveVio
Imports GarveVio.AltaVel
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Partial Public Class SM_Shape


    ''' <summary>
    ''' Finds the largest font size, up to min(1000, maxFontSize), at which the text's unrotated
    ''' bounds fit inside the shape's margins. If the text already fits at the starting size, that
    ''' size is kept unchanged. Otherwise it binary-searches: with min 0 and max 20 it tries 10; if
    ''' 10 fits, min becomes 10 and it tries 15; if 15 fails, max becomes 14 and it tries 12; this
    ''' continues until min meets max. The search is capped at 200 passes. Errors are logged rather
    ''' than thrown.
    ''' </summary>
    Private Sub FitTextToExcelShape(ByRef excelShape As Excel.Shape, maxFontSize As Single, ByRef log As HSLogger)

        Dim textFrame As Excel.TextFrame2 = excelShape.TextFrame2
        Dim textRange As TextRange2 = textFrame.TextRange
        Dim textFormat As Font2 = textRange.Font
        Dim originalRotation As Single? = Nothing
        Try
            ' Set text wrapping and sizing.
            textFrame.WordWrap = MsoTriState.msoTrue
            ' Word wrap is switched on and autosize off so that only font size changes the text
            ' bounds during the search.
            textFrame.AutoSize = MsoAutoSize.msoAutoSizeNone

            Dim x1, x2, x3, x4, y1, y2, y3, y4 As Single

            ' Get the text area's dimensions.
            Dim shape_width As Single = excelShape.Width - textFrame.MarginLeft - textFrame.MarginRight
            ' The available area excludes the four text-frame margins and is measured once, before
            ' any font changes.
            Dim shape_height As Single = excelShape.Height - textFrame.MarginTop - textFrame.MarginBottom

            originalRotation = excelShape.Rotation
            ' Rotation is cleared so RotatedBounds gives axis-aligned extents; the Finally block
            ' restores the saved angle, including after an abort or an error.
            excelShape.Rotation = 0

            textFormat.Size = Math.Min(1000, maxFontSize)

            ' Repeat until the text fits.
            Dim min_font_size As Single, max_font_size As Single
            Dim loop_num As Long = 0
            With textFormat
                min_font_size = 0
                max_font_size = .Size

                Dim text_width As Single
                Dim text_height As Single

                textRange.RotatedBounds(x1, y1, x2, y2, x3, y3, x4, y4)
                text_width = Math.Abs(x2 - x1)
                ' The width is taken from the first two corners returned by RotatedBounds and the
                ' height from the first and fourth corners.
                text_height = Math.Abs(y4 - y1)

                ' The initial test uses strict less-than, so text exactly as large as the area
                ' counts as fitting and skips the search.
                If (shape_width < text_width OrElse shape_height < text_height) Then

                    Do While (min_font_size < max_font_size AndAlso loop_num < 200)

                        If Slide.Presentation.VM.AM.Abort Then
                            ' Exiting here still runs the Finally block, so rotation is restored
                            ' and COM objects are released, but the font stays at the last size
                            ' tried.
                            Exit Sub
                        End If

                        ' See how much room we have for the font to grow.
                        .Size = min_font_size + CSng(Math.Ceiling((max_font_size - min_font_size) / 2))

                        ' See if this size is OK.
                        textRange.RotatedBounds(x1, y1, x2, y2, x3, y3, x4, y4)
                        text_width = Math.Abs(x2 - x1)
                        text_height = Math.Abs(y4 - y1)
                        ' Inside the search a size counts as fitting only when the text is
                        ' strictly smaller than the area in both directions.
                        If ((shape_width > text_width) AndAlso (shape_height > text_height)) Then
                            min_font_size = .Size
                        Else
                            ' A failed size lowers the upper bound to one below it, which
                            ' guarantees the loop narrows even when halving rounds up.
                            max_font_size = .Size - 1
                        End If

                        ' Count loops to avoid getting stuck in an infinite loop.
                        loop_num += 1
                    Loop

                    ' Use the minimum that worked.
                    .Size = Math.Max(1, Math.Min(min_font_size, max_font_size))

                    If .Size = 0 Then .Size = maxFontSize

                End If
            End With

        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error fitting text to shape", ex, "Name", excelShape.Name).Serialize, ex))
        Finally
            If originalRotation.HasValue Then
                excelShape.Rotation = originalRotation.Value
            End If

            MarshalHelper.Release(textFrame)
            MarshalHelper.Release(textRange)
            MarshalHelper.Release(textFormat)

            textFrame = Nothing
            textRange = Nothing
            textFormat = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Reads the top-left cell of rng, chooses between its displayed Text and raw Value2, and
    ''' writes the result through WriteTextToShape. It returns the target shape's autosize setting
    ''' as it was before the write. The row and column hidden states are captured first so the
    ''' Finally block re-hides exactly what this method unhid.
    ''' </summary>
    Private Function WriteCellTextToShape(ByRef rng As Excel.Range, ByRef sh As PowerPoint.Shape, Optional ByRef log As HSLogger = Nothing) As MsoAutoSize

        Dim cell As Excel.Range = rng.Cells(1, 1)

        Dim cellRow As Excel.Range = cell.EntireRow
        Dim cellCol As Excel.Range = cell.EntireColumn

        Dim rowHidden As Boolean = cellRow.Hidden
        Dim colHidden As Boolean = cellCol.Hidden

        If rowHidden Then
            cellRow.Hidden = False
        End If

        If colHidden Then
            cellCol.Hidden = False
        End If

        Dim text As String


        Try

            ' An empty or DBNull cell leaves text as Nothing, which WriteTextToShape then assigns
            ' to the shape.
            If IsDBNull(cell.Value2) OrElse cell.Value2 Is Nothing Then
                text = Nothing
            Else

                'if excel cell contents are numeric, it could be a date, or a time
                ' so we want to use the formatting as shown in excel, and not the underlying value
                'BUT if the cell contains purely numbers, and conditional formatting that results in
                'the text '############################' to overcome indiosyncracies of excel whiulst 
                'keeping visual alignment, RBAR... respect that
                If IsNumeric(cell.Value2) Then

                    'this is rather than converting the cell text to a string and checking the length matches,
                    'this is done so that empty cells formatted to #### pass the test
                    If cell.Text.ToString.StartsWith("#") AndAlso
                       cell.Text.ToString.EndsWith("#") AndAlso
                       cell.Text.ToString.Replace("#", Nothing).Count = 0 Then

                        Try
                            Dim sheet As Excel.Worksheet = cell.Worksheet
                            With sheet
                                'Can only check protection of the worksheet
                                If Not .ProtectContents OrElse .Protection.AllowFormattingColumns Then
                                    ' The original width is saved so the Finally block can put the
                                    ' column back after AutoFit, whichever branch is taken.
                                    Dim ssWidth As Single = cell.EntireColumn.ColumnWidth
                                    Try

                                        cell.EntireColumn.AutoFit()
                                        If cell.Text.ToString.StartsWith("#") AndAlso
                                        cell.Text.ToString.EndsWith("#") AndAlso
                                        cell.Text.ToString.Replace("#", Nothing).Count = 0 Then
                                            'cell is still not wide enough, change text to raw value
                                            log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryBase("There was an issue formatting text. Most likely due to insufficient column width", "Name", Me.Shape.Name).Serialize, Nothing))

                                            ' Hash marks remaining after AutoFit mean the
                                            ' displayed form cannot be recovered, so the
                                            ' underlying value is written instead.
                                            text = CStr(cell.Value2)
                                        Else
                                            text = CStr(cell.Text)
                                        End If
                                    Finally
                                        cell.EntireColumn.ColumnWidth = ssWidth
                                    End Try
                                Else
                                    log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryBase("There was an issue formatting text. Most likely due to insufficient column width", "Name", Me.Shape.Name).Serialize, Nothing))

                                    text = CStr(cell.Value2)
                                End If
                            End With
                            MarshalHelper.Release(sheet)
                            sheet = Nothing
                        Catch ex As Exception
                            ' Any failure while probing the sheet or autofitting falls back to the
                            ' raw value.
                            text = CStr(cell.Value2)
                        End Try
                    Else
                        text = CStr(cell.Text)

                    End If

                Else
                    text = CStr(cell.Text)

                End If

            End If
        Catch ex As Exception
            text = CStr(cell.Text)
            log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error formatting text. Most likely due to insufficient column width", ex, "Name", Me.Shape.Name).Serialize, ex))
        End Try

        Dim retVal As MsoAutoSize
        Try
            ' Cell hiding is undone in Finally, so the worksheet returns to its prior visibility
            ' even if writing to the shape throws.
            retVal = WriteTextToShape(text, sh, cell, log)
        Finally
            If rowHidden Then
                cellRow.Hidden = True
            End If

            If colHidden Then
                cellCol.Hidden = True
            End If
        End Try

        MarshalHelper.Release(cellRow)
        MarshalHelper.Release(cellCol)
        MarshalHelper.Release(cell)

        cell = Nothing

        Return retVal

    End Function
    ''' <summary>
    ''' Replaces the shape's text with the given string, then copies formatting from sourceCell
    ''' character by character. The copy runs only when both sourceCell and log are supplied. The
    ''' returned autosize value is read before the text changes, so callers get the shape's original
    ''' setting.
    ''' </summary>
    Private Function WriteTextToShape(text As String, ByRef sh As PowerPoint.Shape, Optional ByRef sourceCell As Excel.Range = Nothing, Optional ByRef log As HSLogger = Nothing) As MsoAutoSize

        Dim shapeTextFrame2 As PowerPoint.TextFrame2 = sh.TextFrame2
        Dim shapeTextFrame2Legacy As PowerPoint.TextFrame = sh.TextFrame
        Dim shapeTextFrame2LegacyTextRange As PowerPoint.TextRange = shapeTextFrame2Legacy.TextRange

        'setup returnval initial value before it gets changed
        Dim returnVal As MsoAutoSize = shapeTextFrame2.AutoSize

        'set starting unformatted text
        shapeTextFrame2LegacyTextRange.Text = text

        If Not IsNothing(sourceCell) And Not IsNothing(log) Then
            'scroll through characters, and assign the formatting where the excel data 
            Try

                ' These flags record whether the newly written text as a whole is already super-
                ' or subscript; they decide below whether each character's script state is removed
                ' or added.
                Dim isSubScript As Boolean = shapeTextFrame2LegacyTextRange.Font.Subscript = MsoTriState.msoTrue
                Dim isSuperScript As Boolean = shapeTextFrame2LegacyTextRange.Font.Superscript = MsoTriState.msoTrue

                'process format for entire cell
                With sourceCell.Font
                    Dim blnNameNull, blnSizeNull, blnBoldNull, _
                       blnItalicNull, blnUnderlineNull, blnSuperscriptNull, blnSubscriptNull, _
                       blnStrikethroughNull, blnColorNull, blnShadowNull As Boolean

                    ' Excel returns DBNull for a font property whose value differs across the
                    ' cell's characters. Only those mixed properties are copied per character;
                    ' uniform ones keep the shape's existing formatting.
                    blnNameNull = IsDBNull(.Name)
                    blnSizeNull = IsDBNull(.Size)
                    blnBoldNull = IsDBNull(.Bold)
                    blnItalicNull = IsDBNull(.Italic)
                    blnUnderlineNull = IsDBNull(.Underline)
                    blnSuperscriptNull = IsDBNull(.Superscript)
                    blnSubscriptNull = IsDBNull(.Subscript)
                    blnStrikethroughNull = IsDBNull(.Strikethrough)
                    blnColorNull = IsDBNull(.Color)
                    blnShadowNull = IsDBNull(.Shadow)

                    If blnNameNull OrElse
                      blnSizeNull OrElse
                      blnBoldNull OrElse
                      blnItalicNull OrElse
                      blnUnderlineNull OrElse
                      blnSuperscriptNull OrElse
                      blnSubscriptNull OrElse
                      blnStrikethroughNull OrElse
                      blnColorNull OrElse
                      blnShadowNull Then

                        ' Mixed sizes are scaled relative to the cell's first character. With a
                        ' shape size of 18, a first character of 10 pt and a current character of
                        ' 12 pt, the result is 18 * 12 / 10 = 21.6.
                        Dim baseSize As Single = shapeTextFrame2LegacyTextRange.Font.Size
                        For j As Integer = 1 To shapeTextFrame2LegacyTextRange.Characters(-1, -1).Count
                            ' Each character's font is read from DisplayFormat, so it reflects
                            ' formatting shown on screen. The size denominator at the scaling step
                            ' reads the cell's own first-character font instead.
                            Dim sourceFont As Excel.Font = sourceCell.DisplayFormat.Characters(j, 1).Font
                            'do it character by character
                            With shapeTextFrame2LegacyTextRange.Characters(j, 1).Font

                                If blnNameNull Then
                                    .Name = CStr(sourceFont.Name)
                                End If

                                If blnSizeNull Then
                                    .Size = CSng((baseSize * sourceFont.Size) / sourceCell.Characters(1, 1).Font.Size)

                                End If

                                If blnBoldNull Then
                                    ' CInt of an Excel Boolean gives -1 or 0, matching msoTrue and
                                    ' msoFalse.
                                    .Bold = CInt(sourceFont.Bold)
                                End If

                                If blnItalicNull Then
                                    .Italic = CInt(sourceFont.Italic)
                                End If

                                If blnUnderlineNull Then
                                    ' Any Excel underline style other than none becomes a plain
                                    ' on/off underline in the shape.
                                    .Underline = CInt(sourceFont.Underline <> Excel.XlUnderlineStyle.xlUnderlineStyleNone)
                                End If

                                ' When the whole text is already superscript, superscript is only
                                ' ever removed from characters the cell does not mark as
                                ' superscript. The subscript case below mirrors this; for normal
                                ' text, subscript or superscript is added where the cell has it,
                                ' with subscript checked first.
                                If isSuperScript Then
                                    If blnSuperscriptNull AndAlso Not sourceFont.Superscript Then
                                        'remove superscript if source is not nominated superscript
                                        .Superscript = MsoTriState.msoFalse
                                    End If
                                Else
                                    If isSubScript Then
                                        If blnSubscriptNull AndAlso Not sourceFont.Subscript Then
                                            'remove subscript if source is not nominated subscript
                                            .Subscript = MsoTriState.msoFalse
                                        End If
                                    Else
                                        If blnSubscriptNull AndAlso sourceFont.Subscript Then
                                            'add subscript where source is subscript and target is not
                                            .Subscript = MsoTriState.msoTrue

                                        Else

                                            If blnSuperscriptNull AndAlso sourceFont.Superscript Then
                                                'add superscript where source is superscript and target is not
                                                .Superscript = MsoTriState.msoTrue
                                            End If

                                        End If

                                    End If
                                End If

                                If blnStrikethroughNull Then
                                    ' Strikethrough and fill colour are set through the TextFrame2
                                    ' range for the same character position j, not through the
                                    ' legacy font used for the other properties.
                                    shapeTextFrame2.TextRange(j, 1).Font.StrikeThrough = CInt(sourceFont.Strikethrough)
                                End If

                                If blnColorNull Then
                                    ' The Excel colour value is passed through as the RGB integer.
                                    shapeTextFrame2.TextRange(j, 1).Font.Fill.ForeColor.RGB = CInt(sourceFont.Color)
                                End If

                                If blnShadowNull Then
                                    .Shadow = CInt(sourceFont.Shadow)
                                End If

                            End With
                        Next

                    End If

                End With


            Catch ex As System.Runtime.InteropServices.COMException
                ' Formatting failures are logged together with the shape's addresses and modes;
                ' the plain text set above stays in place.
                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error setting chart title character format", ex, "Name", Me.Name, "SourceAddress", Me.SourceAddress, "ConditionAddress", Me.ConditionAddress, "ExportMode", Me.ExportMode, "ResizeMode", Me.ResizeMode).Serialize, ex))

            Catch ex As Exception
                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Error setting chart title character format", ex, "Name", Me.Name, "SourceAddress", Me.SourceAddress, "ConditionAddress", Me.ConditionAddress, "ExportMode", Me.ExportMode, "ResizeMode", Me.ResizeMode).Serialize, ex))
            End Try

        End If

        MarshalHelper.Release(shapeTextFrame2)
        MarshalHelper.Release(shapeTextFrame2Legacy)
        MarshalHelper.Release(shapeTextFrame2LegacyTextRange)

        shapeTextFrame2 = Nothing
        shapeTextFrame2Legacy = Nothing
        shapeTextFrame2LegacyTextRange = Nothing

        Return returnVal

    End Function
    ''' <summary>
    ''' Crops one point from each edge of the pasted picture newSH whose matching outer border on
    ''' sourceRange has no line style. Edges are checked in the order left, right, top, bottom, and
    ''' the abort flag is tested before each one.
    ''' </summary>
    Private Sub CropShapeBorders(sourceRange As Excel.Range, newSH As PowerPoint.Shape)

        Dim borderIndex As Excel.XlBordersIndex
        Dim borders As Excel.Borders = sourceRange.Borders

        For i = 1 To 4

            If Me.Slide.Presentation.VM.AM.Abort Then Exit Sub

            Select Case i
                Case 1
                    borderIndex = Excel.XlBordersIndex.xlEdgeLeft
                Case 2
                    borderIndex = Excel.XlBordersIndex.xlEdgeRight
                Case 3
                    borderIndex = Excel.XlBordersIndex.xlEdgeTop
                Case 4
                    borderIndex = Excel.XlBordersIndex.xlEdgeBottom
            End Select

            Dim sourceBorder As Excel.Border = borders.Item(borderIndex)

            ' An edge with any visible border style is left uncropped, so the drawn border stays
            ' in the picture.
            If CInt(sourceBorder.LineStyle) = Excel.XlLineStyle.xlLineStyleNone Then
                Select Case i
                    Case 1
                        newSH.PictureFormat.CropLeft = 1
                    Case 2
                        newSH.PictureFormat.CropRight = 1
                    Case 3
                        newSH.PictureFormat.CropTop = 1
                    Case 4
                        newSH.PictureFormat.CropBottom = 1
                End Select
            End If

            MarshalHelper.Release(sourceBorder)
            sourceBorder = Nothing

        Next

    End Sub

    ''' <summary>
    ''' A table takes priority over a chart. A chart becomes LinkedElement only when its data is
    ''' linked, and any other shape defaults to Text; Nothing gives NotSet.
    ''' </summary>
    Public Shared Function GetDefaultExportMode(s As PowerPoint.Shape) As SM_ExportMode
        If Not IsNothing(s) Then
            If CBool(s.HasTable) Then
                Return SM_ExportMode.Table
            Else
                If CBool(s.HasChart) Then
                    If SM_Shape.IsLinkedElement(s) Then
                        Return SM_ExportMode.LinkedElement
                    Else
                        Return SM_ExportMode.Chart
                    End If
                Else
                    Return SM_ExportMode.Text
                End If
            End If
        Else
            Return SM_ExportMode.NotSet
        End If
    End Function
    ''' <summary>
    ''' Tables default to resizing in height only, other shapes to no resizing, and Nothing to
    ''' NotSet.
    ''' </summary>
    Public Shared Function GetDefaultResizeMode(s As PowerPoint.Shape) As SM_ResizeMode

        If Not IsNothing(s) Then
            If CBool(s.HasTable) Then
                Return SM_ResizeMode.ResizeHeight
            Else
                Return SM_ResizeMode.NoResize
            End If
        Else
            Return SM_ResizeMode.NotSet
        End If

    End Function
    Public Shared Function GetDefaultHorizontalAlignment() As SM_HorizontalAlignment
        Return SM_HorizontalAlignment.Left
    End Function
    Public Shared Function GetDefaultVerticalAlignment() As SM_VerticalAlignment
        Return SM_VerticalAlignment.Top
    End Function

    ''' <summary>
    ''' Detects the shape by an exact tag name and tag value pair.
    ''' </summary>
    Public Shared Function IsThinkcellShape(s As PowerPoint.Shape) As Boolean
        Return s.Tags.Item("thinkcellShapeDoNotDelete") = "thinkcellActiveDocDoNotDelete"
    End Function


    ''' <summary>
    ''' The shape is in scope when it has a source address, scaling is enabled, it is a linked chart
    ''' set to break its link, or it has a condition whose action is delete. In VB an empty address
    ''' compares equal to Nothing and counts as unset. The Boolean result is converted with CInt, so
    ''' true yields -1 and false 0.
    ''' </summary>
    Public ReadOnly Property IsInScope As Integer
        Get
            Return CInt(Me.SourceAddress <> Nothing OrElse Me.EnableScaling OrElse (ExportMode = SM_ExportMode.LinkedElement AndAlso BreakLink AndAlso IsLinkedElement(Me.Shape)) OrElse (Me.ConditionAddress <> Nothing And Me.ConditionMetActionDelete))
        End Get
    End Property

    Public Shared Function IsLinkedElement(s As PowerPoint.Shape) As Boolean

        'breaklink is false if it's a graph or a table or a spreadsheet object

        If CBool(s.HasChart) Then
            ' Only placeholder and chart shape types are checked for linked data; any other shape,
            ' even one with a chart, returns False.
            If s.Type = MsoShapeType.msoPlaceholder OrElse
               s.Type = MsoShapeType.msoChart Then
                Dim shapeChart As PowerPoint.Chart = s.Chart
                Dim chartData As PowerPoint.ChartData = shapeChart.ChartData
                Try
                    ' The value is read before the Finally block releases chartData and
                    ' shapeChart.
                    Return chartData.IsLinked

                Finally

                    MarshalHelper.Release(chartData)
                    MarshalHelper.Release(shapeChart)
                End Try

            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Swaps a picture, bitmap or object placeholder for a plain textbox with the same position and
    ''' size, then points Me.Shape at the new textbox. The swap happens only when the placeholder
    ''' holds no text frame, chart, SmartArt or table, and no diagram unless PowerPoint's major
    ''' version is above 14. Errors are logged when a logger is given and never rethrown.
    ''' </summary>
    Public Sub ReplaceImagePlaceholders(Optional log As HSLogger = Nothing)
        'remove placeholders as needed, so that they dont disappear
        'this is the part of the code that modifies the slide

        Dim userLayout As Boolean = True

        Try
            ' Reading PlaceholderFormat throws for a shape that is not a placeholder, which clears
            ' userLayout and skips the replacement.
            If Me.Shape.PlaceholderFormat.Name = "DummyTextAlwaysFalse" Then
                'This serves no purpose other than to produce an output were further code is not executed
            End If
        Catch ex As Exception
            userLayout = False
        End Try

        Try

            If userLayout Then

                If Me.Shape.PlaceholderFormat.Type = PowerPoint.PpPlaceholderType.ppPlaceholderBitmap OrElse
                   Me.Shape.PlaceholderFormat.Type = PowerPoint.PpPlaceholderType.ppPlaceholderPicture OrElse
                   Me.Shape.PlaceholderFormat.Type = PowerPoint.PpPlaceholderType.ppPlaceholderObject Then

                    'if its not safe, then create a text box in place:
                    If Not Me.Shape.HasTextFrame AndAlso
                    Not Me.Shape.HasChart AndAlso
                    Not Me.Shape.HasSmartArt Then

                        If PowerpointFunctions.GetPowerPointVersionMajor(Slide.Slide) > 14 OrElse Not Me.Shape.HasDiagram Then

                            'for some reason placeholder textboxes are not always supported - so images in powerpoint 2010 call 
                            If Not Me.Shape.HasTable Then

                                Dim newText As PowerPoint.Shape

                                newText = Me.Slide.Slide.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal,
                                                                               Me.Shape.Left, Me.Shape.Top, Me.Shape.Width, Me.Shape.Height)

                                ' The original placeholder type is stored on the textbox as a tag.
                                ' It must be read before Delete, since the old shape cannot be
                                ' queried afterwards.
                                newText.Tags.Add(TAG_OriginalPlaceholderType, CStr(CInt(Me.Shape.PlaceholderFormat.Type)))

                                Me.Shape.Delete()
                                ' Later members of this instance act on the textbox, because the
                                ' deleted placeholder is no longer on the slide.
                                Me.Shape = newText

                            End If

                        End If

                    End If

                End If

            End If

        Catch ex As COMException
            If Not IsNothing(log) Then
                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Making placeholder temporarily permanent failed", ex).Serialize, ex))
            End If
        Catch ex As Exception
            If Not IsNothing(log) Then
                log.Log(New LogEntry(LoggingEventType.Exception, New JSONLogEntryException("Making placeholder temporarily permanent failed", ex).Serialize, ex))
            End If
        End Try

    End Sub
End Class
