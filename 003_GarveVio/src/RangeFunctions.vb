' Translates between Excel objects and the text references that name them, and navigates to those
' objects. In one direction, GetNameOrElseAddressForRange tries a defined name, then a whole
' table, then a table column, then a sheet-qualified address or spill reference, and charts are
' handled separately. In the other direction, GetRangeFromString, GetShapeFromString and
' GetChartFromString parse those same forms back, and GetValueList, ScrollToRange and
' ScrollToChart build on them. Intermediate COM objects go to MarshalHelper.Release once used,
' while objects returned to callers are left for them to release. The navigation routines suspend
' Excel events through ExcelProcessingMode and restore them in a Finally block, so events come
' back on even when a step throws.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Threading

Public Module RangeFunctions
    ''' <summary>
    ''' These are the default delimiters for pivot field references; GetValueList and
    ''' IsPivotFieldRefrence pass them to PivotTableFunctions, and GetValueList treats input as a
    ''' pivot reference only when it contains both the left and the right delimiter.
    ''' </summary>
    Private Const ConstPivotDelimSheet As String = "!"
    Private Const ConstPivotDelimLeft As String = "<<"
    Private Const ConstPivotDelimRight As String = ">>"

    ''' <summary>
    ''' Returns the sheet part before the first "!", dropping a leading "=" and removing all single
    ''' quotes, so "='My Sheet'!A1" gives "My Sheet". Input without "!" yields Nothing, which lets
    ''' callers tell a plain name from a sheet reference.
    ''' </summary>
    Public Function GetWorksheetNameFromString(ByVal address As String) As String
        If address.Contains("!") Then
            If address.Substring(0, 1) = "=" Then
                Return address.Substring(1, address.IndexOf("!") - 1).Replace("'", "")
            Else
                Return address.Substring(0, address.IndexOf("!")).Replace("'", "")
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns everything after the first "!", so "'Data'!A1:B4" gives "A1:B4". Text without "!"
    ''' gives Nothing, and a trailing "!" gives an empty string.
    ''' </summary>
    Public Function GetAddressFromString(ByVal address As String) As String
        If address.Contains("!") Then
            Return address.Substring(address.IndexOf("!") + 1)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Describes a Range or a Chart as text, choosing the most readable form first: a defined name,
    ''' then the name of a table the range exactly covers, then a table column reference, and only
    ''' then a quoted sheet address. Any other object type gives Nothing. The address fallback
    ''' always succeeds for a range, so it has to run last.
    ''' </summary>
    Public Function GetNameOrElseAddressForRange(ByRef target As Object,
                                                 allowSpillRange As Boolean,
                                                 ByVal multiCellSelect As Boolean) As String
        If IsNothing(target) Then Return Nothing
        Dim s As String = Nothing
        ' The type is matched by name through TypeName because the target arrives as a late-bound
        ' Object.
        If TypeName(target).Equals(GetType(Range).Name) Then
            Dim rng As Range = CType(target, Range)
            s = GetNameFromRange(rng)
            If s = Nothing Then
                s = GetListObjectNameFromRange(rng)
            End If
            If s = Nothing Then
                s = GetListColumnNameFromRange(rng)
            End If
            If s = Nothing Then
                s = CreateAddressStringFromRange(rng, allowSpillRange, multiCellSelect)
            End If
        ElseIf TypeName(target).Equals(GetType(Chart).Name) Then
            s = CreateAddressForChart(CType(target, Chart))
        End If
        Return s
    End Function

    ''' <summary>
    ''' Performs the same lookup as the Object overload, but the subject is the workbook's active
    ''' chart if there is one, and otherwise the application's current selection. A selection that
    ''' is not a Range yields Nothing.
    ''' </summary>
    Public Function GetNameOrElseAddressForRange(ByRef wb As Workbook,
                                                 allowSpillRange As Boolean,
                                                 multiselect As Boolean) As String
        Dim s As String = Nothing
        If wb IsNot Nothing Then
            Dim c As Chart = wb.ActiveChart
            If IsNothing(c) Then
                Dim selection As Object = wb.Application.Selection
                If IsNothing(selection) OrElse Not TypeName(selection).Equals(GetType(Range).Name) Then Return Nothing
                Dim rng As Range = CType(selection, Range)
                s = GetNameFromRange(rng)
                If s = Nothing Then
                    s = GetListObjectNameFromRange(rng)
                End If
                If s = Nothing Then
                    s = GetListColumnNameFromRange(rng)
                End If
                If s = Nothing Then
                    s = CreateAddressStringFromRange(rng, allowSpillRange, multiselect)
                End If
            Else
                s = CreateAddressForChart(c)
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' A chart sheet, whose parent is the workbook, gives "'ChartName'!" with nothing after the
    ''' "!"; GetChartFromString and ScrollToRange recognise that trailing "!". An embedded chart
    ''' gives "'SheetName'!ChartObjectName", and any other parent gives Nothing.
    ''' </summary>
    Public Function CreateAddressForChart(ByVal target As Chart) As String
        If IsNothing(target) Then Return Nothing
        Dim address As String = Nothing
        Dim parent As Object = target.Parent
        If TypeName(parent).Equals(GetType(Workbook).Name) Then
            address = "'" & target.Name & "'!"
        ElseIf TypeName(parent).Equals(GetType(ChartObject).Name) Then
            address = "'" & CType(CType(parent, ChartObject).Parent, Worksheet).Name & "'!" & CType(parent, ChartObject).Name
        End If
        ' The parent was fetched as its own COM reference, so it is released once the address has
        ' been built.
        MarshalHelper.Release(parent)
        Return address
    End Function

    ''' <summary>
    ''' Builds "'Sheet'!Address" in relative A1 style, without $ signs. When allowSpillRange and
    ''' multiCellSelect are both set, a range that is exactly a spill, or just its anchor cell, is
    ''' written as the anchor plus "#", as in "'Sheet1'!B2#". Otherwise multiCellSelect chooses
    ''' between the full address and the top-left cell only, so B2:C3 with the flag off gives
    ''' "'Sheet1'!B2".
    ''' </summary>
    Public Function CreateAddressStringFromRange(ByVal target As Range,
                                                 ByVal allowSpillRange As Boolean,
                                                 ByVal multiCellSelect As Boolean) As String
        If IsNothing(target) Then Return Nothing
        Dim ts As Worksheet = target.Worksheet
        Dim address As String = Nothing
        If allowSpillRange Then
            If multiCellSelect Then
                ' HasSpill, SpillParent and SpillingToRange are read late-bound by name, and a
                ' DBNull result from HasSpill is treated as no spill.
                Dim hasSpill = CallByName(target, "hasSpill", CallType.Get)
                If Not IsDBNull(hasSpill) AndAlso CBool(hasSpill) Then
                    Dim spillParent As Range = CType(CallByName(target.Cells(1, 1), "SpillParent", CallType.Get), Range)
                    Dim spillRange As Range = CType(CallByName(target.Cells(1, 1), "SpillingToRange", CallType.Get), Range)
                    If spillRange IsNot Nothing Then
                        ' And binds tighter than OrElse, so the test means: either the range
                        ' equals the whole spill range, or it is a single cell that is the spill
                        ' anchor.
                        If spillRange.Address(False, False, XlReferenceStyle.xlA1) = target.Address(False, False, XlReferenceStyle.xlA1) _
                            OrElse target.Cells.Count = 1 And spillParent.Address(False, False, XlReferenceStyle.xlA1) = target.Address(False, False, XlReferenceStyle.xlA1) Then
                            address = "'" & ts.Name & "'!" & spillParent.Address(False, False, XlReferenceStyle.xlA1) & "#"
                        End If
                    End If
                End If
            End If
        End If
        If address Is Nothing Then
            If multiCellSelect Then
                address = "'" & ts.Name & "'!" &
                             target.Address(False, False, XlReferenceStyle.xlA1)
            Else
                address = "'" & ts.Name & "'!" &
                             CType(target.Cells(1, 1), Range).Address(False, False, XlReferenceStyle.xlA1)
            End If
        End If
        MarshalHelper.Release(ts)
        Return address
    End Function

    ''' <summary>
    ''' Two ranges count as equal when they have the same number of cells and their intersection
    ''' still has that many cells, so every cell of one lies in the other. A1:A4 and A1:B2 both have
    ''' 4 cells, but their intersection A1:A2 has only 2, so the result is False. If either argument
    ''' is Nothing, the result is False.
    ''' </summary>
    Public Function RangesEqual(ByRef range1 As Range, ByRef range2 As Range) As Boolean
        Dim b As Boolean = False
        If Not IsNothing(range1) _
            AndAlso Not IsNothing(range2) _
            AndAlso range1.Count = range2.Count Then
            Dim a As Application = range1.Application
            Dim rng As Range = a.Intersect(range1, range2)
            If rng IsNot Nothing AndAlso rng.Count = range1.Count Then b = True
            MarshalHelper.Release(a)
            MarshalHelper.Release(rng)
        End If
        Return b
    End Function

    ''' <summary>
    ''' Returns the defined name attached to the range. Reading Range.Name throws when there is
    ''' none; that exception is swallowed and the result stays Nothing. For a multi-cell range, the
    ''' name's target must match the range exactly through RangesEqual.
    ''' </summary>
    Public Function GetNameFromRange(ByRef target As Range) As String
        Dim s As String = Nothing
        Dim n As Name = Nothing
        Try
            n = target.Name
        Catch ex As Exception
            'do nothing
        End Try
        If Not IsNothing(n) Then
            Dim cnt As Integer = target.Count
            If cnt = 1 Then
                'include all cellnames like Sheet1!A1
                Return n.Name
            Else
                Dim r As Range = n.RefersToRange
                If RangesEqual(r, target) Then
                    s = n.Name
                End If
                MarshalHelper.Release(r)
            End If
        End If
        MarshalHelper.Release(n)
        Return s
    End Function

    ''' <summary>
    ''' Returns a structured reference such as "Table1[Qty]" or "Table1[[Qty]:[Price]]" when the
    ''' range lies within a table body. Multi-area ranges and ranges outside any table give Nothing.
    ''' </summary>
    Public Function GetListColumnNameFromRange(ByRef target As Range) As String
        Dim lo As ListObject = Nothing
        Dim s As String = Nothing
        If IsNothing(target) OrElse IsNothing(target.Areas) OrElse target.Areas.Count > 1 Then
            Return Nothing
        End If
        Try
            lo = target.ListObject
        Catch ex As Exception
            'do nothing
        End Try
        If Not IsNothing(lo) Then
            Dim loTarget As Range
            ' An empty table has no data rows, so its insert row stands in as the body.
            If lo.ListRows.Count > 0 Then
                loTarget = lo.DataBodyRange
            Else
                loTarget = lo.InsertRowRange
            End If
            ' The range must touch the body; a selection lying only in the header does not
            ' intersect it and gives Nothing.
            If Not IsNothing(loTarget.Application.Intersect(loTarget, target)) Then
                'Total row cannot be part of listcolumn name
                Dim i As Integer = loTarget.Column
                ' This is the 1-based table column of the range's first column: with the body
                ' starting at column C (3) and the target at column E (5), x = 5 - 3 + 1 = 3, the
                ' third list column.
                Dim x As Integer = target.Column - i + 1
                Dim lc As ListColumns = lo.ListColumns
                If x >= 1 And x <= lc.Count Then
                    Dim lcol As ListColumn = lo.ListColumns(x)
                    Dim colrng As Range = GetListColumnRange(lcol)
                    Dim cols As Range = target.Columns
                    If cols.Count = 1 Then
                        ' A single selected column must cover that column's whole body; a partial
                        ' selection gives Nothing here, so the caller falls back to a plain
                        ' address.
                        If target.Application.Intersect(colrng, target).Count = colrng.Count Then
                            s = CreateListColumnName(lcol)
                        End If
                    Else
                        ' j is the sheet column of the range's last column, and j - i + 1 is its
                        ' table column index. Only the first column is checked for full coverage,
                        ' and the span must end inside the table.
                        Dim j As Integer = target.Column + cols.Count - 1
                        If target.Application.Intersect(colrng, target).Count = colrng.Count Then
                            If j - i + 1 <= lo.ListColumns.Count Then
                                Dim lcol2 As ListColumn = lo.ListColumns(j - i + 1)
                                s = CreateListColumnName(lcol, lcol2)
                                MarshalHelper.Release(lcol2)
                            End If
                        End If
                    End If
                    MarshalHelper.Release(lcol)
                    MarshalHelper.Release(cols)
                End If
                MarshalHelper.Release(lc)
            End If
            MarshalHelper.Release(loTarget)
        End If
        MarshalHelper.Release(lo)
        Return s
    End Function

    ''' <summary>
    ''' Returns the column's body cells. With headers, the range is shifted one row below the header
    ''' and resized to the row count, with a minimum of 1, so an empty table yields the single row
    ''' under the header. Without headers, the whole column range is returned.
    ''' </summary>
    Public Function GetListColumnRange(ByRef listColumn As ListColumn) As Range
        Dim lo As ListObject = CType(listColumn.Parent, ListObject)
        Dim lr As ListRows = lo.ListRows
        If lo.ShowHeaders Then
            Dim rng As Range = listColumn.Range
            Dim rng2 As Range = rng.Offset(1, 0)
            GetListColumnRange = rng2.Resize(Math.Max(1, lr.Count))
            MarshalHelper.Release(rng)
            MarshalHelper.Release(rng2)
        Else
            GetListColumnRange = listColumn.Range
        End If
        MarshalHelper.Release(lr)
        MarshalHelper.Release(lo)
    End Function

    ''' <summary>
    ''' Returns the table name only when the range exactly covers the table's full range, header and
    ''' total rows included. An exception while reading ListObject is swallowed, which leaves the
    ''' result Nothing.
    ''' </summary>
    Public Function GetListObjectNameFromRange(ByRef target As Range) As String
        Dim lo As ListObject = Nothing
        Dim s As String = Nothing
        Try
            lo = target.ListObject
        Catch ex As Exception
            'do nothing
        End Try
        If Not IsNothing(lo) Then
            Dim rng As Range = lo.Range
            If RangesEqual(rng, target) Then
                s = lo.Name
            End If
            MarshalHelper.Release(rng)
        End If
        MarshalHelper.Release(lo)
        Return s
    End Function

    ''' <summary>
    ''' Formats a structured reference: a single column as "Table1[Qty]" and a span as
    ''' "Table1[[Qty]:[Price]]". GetRangeFromString parses both shapes back into ranges.
    ''' </summary>
    Public Function CreateListColumnName(ByRef listColumnStart As ListColumn,
                                         Optional ByRef listColumnEnd As ListColumn = Nothing) As String
        Dim lo As ListObject = CType(listColumnStart.Parent, ListObject)
        If IsNothing(listColumnEnd) Then
            CreateListColumnName = lo.Name & "[" & listColumnStart.Name & "]"
        Else
            CreateListColumnName = lo.Name & "[[" & listColumnStart.Name & "]:[" & listColumnEnd.Name & "]]"
        End If
        MarshalHelper.Release(lo)
    End Function

    ''' <summary>
    ''' Resolves text produced by the functions above back to a Range. Text containing "!" is read
    ''' as a sheet plus an address, and text containing "[" as a table column reference. If neither
    ''' yields a range, the whole text is tried as a defined name and then as a table name. Nothing
    ''' is returned when every attempt fails.
    ''' </summary>
    Public Function GetRangeFromString(ByRef wb As Workbook, ByVal input As String) As Range
        If input = Nothing Then Return Nothing
        Dim rng As Range = Nothing

        If input.Contains("!") Then
            'Cell Address Reference
            Dim sheetName As String = GetWorksheetNameFromString(input)
            Dim address As String = GetAddressFromString(input)

            ' The sheet is checked first so that an unknown sheet skips the lookup; an invalid
            ' address throws inside the Try and leaves rng as Nothing.
            If WorkbookFunctions.WorksheetExists(wb, sheetName) Then
                Dim ws As Worksheet = wb.Worksheets(sheetName)
                Try
                    rng = ws.Range(address)
                    Exit Try
                Catch ex As Exception
                    'do nothing
                Finally
                    MarshalHelper.Release(ws)
                End Try
            End If
        ElseIf input.Contains("[") Then
            'Listobject Address Reference
            Dim lstName As String = input.Substring(0, input.IndexOf("["))
            Dim lst As ListObject = ListObjectFunctions.GetListObjectInWorkbook(wb, lstName)
            If lst IsNot Nothing Then
                Dim str1 As String
                Dim str2 As String
                If input.Contains("[[") AndAlso
                   input.Contains("]:[") AndAlso
                   input.Contains("]]") Then
                    ' For "T[[Qty]:[Price]]", "[[" is at index 1 and the first "]" at index 6, so
                    ' str1 is the 3 characters from index 3, "Qty". "]:[" is at index 6 and "]]"
                    ' at index 14, so str2 is the 5 characters from index 9, "Price".
                    str1 = input.Substring(input.IndexOf("[[", 0) + 2, input.IndexOf("]") - input.IndexOf("[[", 0) - 2)
                    str2 = input.Substring(input.IndexOf("]:[", 0) + 3, input.IndexOf("]]", 0) - input.IndexOf("]:[", 0) - 3)
                Else
                    ' In the single-column form, "T[Qty]" gives "Qty]", and removing the bracket
                    ' leaves "Qty", which serves as both ends.
                    str1 = input.Substring(input.IndexOf("[") + 1).Replace("]", "")
                    str2 = str1
                End If
                Dim rngStart As Range = Nothing
                Dim rngEnd As Range = Nothing
                Try
                    If str1 <> Nothing Then
                        Dim lc1 As ListColumn = ListObjectFunctions.GetListColumnByName(lst, str1)
                        If Not IsNothing(lc1) Then
                            rngStart = lc1.DataBodyRange
                        End If
                    End If
                    If str2 <> Nothing Then
                        Dim lc2 As ListColumn = ListObjectFunctions.GetListColumnByName(lst, str2)
                        If Not IsNothing(lc2) Then
                            rngEnd = lc2.DataBodyRange
                        End If
                    End If
                    If rngStart IsNot Nothing AndAlso
                       rngEnd IsNot Nothing Then
                        ' The result spans from the start column's body to the end column's body,
                        ' with the height of the start column's body.
                        rng = rngStart.Resize(, rngEnd.Column - rngStart.Column + 1)
                    End If
                    Exit Try
                Catch ex As Exception
                    'do nothing
                Finally
                    MarshalHelper.Release(rngStart)
                    MarshalHelper.Release(rngEnd)
                End Try
            End If
            MarshalHelper.Release(lst)
        End If

        ' This fallback also handles "!" or "[" text that failed above, such as a sheet-scoped
        ' name, which GetNamedRangeByName retries without its sheet prefix.
        If IsNothing(rng) Then
            'Check if Named Range
            Dim nr As Name = GetNamedRangeByName(wb, input)
            If nr IsNot Nothing Then
                rng = nr.RefersToRange
            End If
            MarshalHelper.Release(nr)

            'Check if Listobject with given name
            If IsNothing(rng) Then
                Dim lo As ListObject = ListObjectFunctions.GetListObjectInWorkbook(wb, input)
                If Not IsNothing(lo) Then rng = lo.Range
                MarshalHelper.Release(lo)
            End If
        End If

        Return rng
    End Function

    ''' <summary>
    ''' Looks up a workbook name; Names.Item throws for an unknown name, and that exception is
    ''' swallowed. If the full text fails and contains a "!" that is not at the end, the part after
    ''' the first "!" is tried, so "Sheet1!Total" can find "Total". Nothing or empty input returns
    ''' Nothing without touching the workbook.
    ''' </summary>
    Public Function GetNamedRangeByName(wb As Workbook, n As String) As Name
        GetNamedRangeByName = Nothing

        If IsNothing(wb) OrElse n = Nothing Then Return GetNamedRangeByName
        Dim nameList As Names = wb.Names

        Try
            GetNamedRangeByName = nameList.Item(n)
        Catch ex As Exception
            'do nothing
        End Try

        Try
            If IsNothing(GetNamedRangeByName) AndAlso
                n.Contains("!") AndAlso
                Not n.EndsWith("!") Then
                GetNamedRangeByName = nameList.Item(n.Substring(n.IndexOf("!") + 1))
            End If
        Catch ex As Exception
            'do nothing
        End Try
        MarshalHelper.Release(nameList)
        Return GetNamedRangeByName
    End Function

    ''' <summary>
    ''' Splits "'Sheet1'!Chart 1" into sheet "Sheet1" and shape "Chart 1", then returns the first
    ''' shape on that sheet with exactly that name. The matching shape is handed to the caller
    ''' unreleased, while each non-matching shape is released as the loop passes it.
    ''' </summary>
    Public Function GetShapeFromString(wb As Workbook, input As String) As Shape
        GetShapeFromString = Nothing
        If Not IsNothing(input) AndAlso
                input.Contains("!") AndAlso
                Not input.EndsWith("!") Then
            Dim sheetName As String = input.Substring(0, input.IndexOf("!")).Replace("'", "")
            Dim shapeName As String = input.Substring(input.IndexOf("!") + 1)

            If WorkbookFunctions.WorksheetExists(wb, sheetName) Then
                Dim ws As Worksheet = CType(wb.Worksheets(sheetName), Worksheet)
                Try
                    Dim allShapes As Shapes = ws.Shapes
                    If Not IsNothing(allShapes) Then
                        For i As Integer = 1 To allShapes.Count
                            Dim shp As Shape = allShapes.Item(i)
                            If shp.Name = shapeName Then
                                GetShapeFromString = shp
                                Exit For
                            End If
                            MarshalHelper.Release(shp)
                        Next
                        MarshalHelper.Release(allShapes)
                    End If
                Catch ex As Exception
                    'do nothing
                End Try
                MarshalHelper.Release(ws)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True only when exactly one shape on the sheet has the name: the first match sets the
    ''' flag, and a second match clears it and ends the scan. No match, a missing sheet or an empty
    ''' shape name all give False.
    ''' </summary>
    Public Function IsShapeUnique(wb As Workbook, input As String) As Boolean
        IsShapeUnique = False
        Dim ctr As Boolean = False
        If input.Contains("!") Then
            Dim sheetName As String = input.Substring(0, input.IndexOf("!")).Replace("'", "")
            Dim shapeName As String = input.Substring(input.IndexOf("!") + 1)
            If shapeName <> Nothing AndAlso
                WorkbookFunctions.WorksheetExists(wb, sheetName) Then
                Dim ws As Worksheet = CType(wb.Worksheets(sheetName), Worksheet)
                Try
                    Dim allShapes As Shapes = ws.Shapes
                    If Not IsNothing(allShapes) Then
                        For i As Integer = 1 To allShapes.Count
                            Dim shp As Shape = allShapes.Item(i)
                            If shp.Name = shapeName Then
                                If Not ctr Then
                                    ctr = True
                                Else
                                    ctr = False
                                    MarshalHelper.Release(shp)
                                    Exit For
                                End If
                            End If
                            MarshalHelper.Release(shp)
                        Next
                        MarshalHelper.Release(allShapes)
                    End If
                Catch ex As Exception
                    'do nothing
                End Try
                MarshalHelper.Release(ws)
            End If
        End If
        Return ctr
    End Function

    ''' <summary>
    ''' Accepts two text forms. A chart sheet reference such as "'Chart1'!" loses its last two
    ''' characters and its quotes, leaving "Chart1". If no chart sheet has that name, the text is
    ''' tried as a sheet plus shape reference, and that shape's chart is returned if it has one.
    ''' </summary>
    Public Function GetChartFromString(ByVal wb As Workbook,
                                       ByVal input As String) As Chart
        If Not IsNothing(input) AndAlso input.Length > 1 Then
            Dim sheetName As String = input.Substring(0, input.Length - 2).Replace("'", "")
            If WorkbookFunctions.ChartsheetExists(wb, sheetName) Then
                Try
                    Dim c As Chart = CType(wb.Charts(sheetName), Chart)
                    Return c
                Catch ex As Exception
                    'do nothing
                End Try
            Else
                'might be a Charts without Chartsheet. Case Sensitive.
                Dim s As Shape = GetShapeFromString(wb, input)
                If Not IsNothing(s) AndAlso s.HasChart = MsoTriState.msoTrue Then
                    Return s.Chart
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Collects the values for a reference. Text containing both pivot delimiters is resolved to a
    ''' pivot field, and the values of its visible items are returned in item order. Any other text
    ''' goes through GetRangeFromString and its cell values are added. A Nothing workbook or an
    ''' unresolvable reference gives an empty list rather than Nothing.
    ''' </summary>
    Public Function GetValueList(wb As Workbook,
                                 input As String,
                                 Optional DelimSheet As String = ConstPivotDelimSheet,
                                 Optional DelimLeft As String = ConstPivotDelimLeft,
                                 Optional DelimRight As String = ConstPivotDelimRight) As List(Of Object)
        Dim pl As New List(Of Object)
        If IsNothing(wb) Then Return pl
        If input.Contains(DelimLeft) AndAlso input.Contains(DelimRight) Then
            Dim pf As PivotField = PivotTableFunctions.GetPivotFieldInWorkbook(wb, input, DelimSheet, DelimLeft, DelimRight)
            If Not IsNothing(pf) Then
                Dim pitems As PivotItems = CType(pf.PivotItems, PivotItems)
                If Not IsNothing(pitems) Then
                    For i As Integer = 1 To pitems.Count
                        Dim pi As PivotItem = CType(pitems.Item(i), PivotItem)
                        If pi.Visible Then
                            pl.Add(pi.Value)
                        End If
                        MarshalHelper.Release(pi)
                    Next
                    MarshalHelper.Release(pitems)
                End If
                MarshalHelper.Release(pf)
            End If
        Else
            Dim rng As Range = GetRangeFromString(wb, input)
            If Not IsNothing(rng) Then
                If rng.Count = 1 Then
                    pl.Add(rng.Value)
                Else
                    ' For several cells, Value is a 2-D array; its bounds are read with LBound and
                    ' UBound rather than assumed, and the nested loops keep row-major order, so
                    ' A1:B2 gives A1, B1, A2, B2.
                    Dim values As Object(,) = rng.Value
                    For r As Integer = LBound(values, 1) To UBound(values, 1)
                        For c As Integer = LBound(values, 2) To UBound(values, 2)
                            pl.Add(values(r, c))
                        Next
                    Next
                    MarshalHelper.Release(values)
                End If
                MarshalHelper.Release(rng)
            End If
        End If
        Return pl
    End Function

    ''' <summary>
    ''' Lists the visible names together with their RefersTo text; with validOnly, names whose
    ''' formula contains "#REF!" are left out. Each name is read inside its own Try, so an
    ''' unreadable name is skipped instead of ending the list.
    ''' </summary>
    Public Function GetNamedRangesList(wb As Workbook, Optional validOnly As Boolean = False) As List(Of NamedRangePlus)
        Dim nrp As New List(Of NamedRangePlus)
        Try
            If Not IsNothing(wb) Then
                Dim nrs As Names = wb.Names
                For i As Integer = 1 To nrs.Count
                    Try
                        Dim nr As Name = nrs.Item(i)
                        If nr.Visible Then
                            If Not validOnly OrElse Not CStr(nr.RefersTo).Contains("#REF!") Then
                                nrp.Add(New NamedRangePlus(nr.Name, CStr(nr.RefersTo)))
                            End If
                        End If
                        MarshalHelper.Release(nr)
                    Catch ex As Exception
                        'do nothing
                    End Try
                Next
                MarshalHelper.Release(nrs)
            End If
        Catch ex As Exception
            'do nothing
        End Try
        Return nrp
    End Function

    ''' <summary>
    ''' Brings the range's sheet to the front and scrolls the first window so the range sits roughly
    ''' centred. Events are turned off for the duration and restored in Finally even if activation
    ''' or scrolling throws.
    ''' </summary>
    Public Sub ScrollToRange(WB As Workbook, r As Range, Optional ByVal selectRange As Boolean = False)
        Dim epm As New ApplicationFunctions.ExcelProcessingMode(WB.Application)
        Try
            epm.DisableEvents()
            If Not IsNothing(r) Then
                WB.Activate()
                Dim ws As Worksheet = CType(r.Parent, Worksheet)
                ws.Activate()
                Dim cr As Range = ws.Cells.SpecialCells(XlCellType.xlCellTypeVisible)
                Dim rngToScroll As Boolean = True
                If Not IsNothing(cr) Then
                    ' The visible cells within the window's visible range set the window size used
                    ' for centring. When that intersection is Nothing, the window's VisibleRange
                    ' is used directly in the branch below.
                    cr = WB.Application.Intersect(cr, WB.Windows(1).VisibleRange)
                    If Not IsNothing(cr) Then
                        ' Centring works like this: a target at column 50 that is 3 columns wide,
                        ' in a window showing 20 columns, gives 50 + 1 - 10 = 41 as the first
                        ' shown column. Math.Max keeps the result at 1 or more near the sheet's
                        ' top-left corner.
                        WB.Windows(1).ScrollColumn = CInt(Math.Max(1, r.Column + Math.Floor(r.Columns.Count / 2) - Math.Floor(cr.Columns.Count / 2)))
                        WB.Windows(1).ScrollRow = CInt(Math.Max(1, r.Row + Math.Floor(r.Rows.Count / 2) - Math.Floor(cr.Rows.Count / 2)))
                        rngToScroll = False
                    End If
                End If
                If rngToScroll Then
                    WB.Windows(1).ScrollColumn = CInt(Math.Max(1, r.Column + Math.Floor(r.Columns.Count / 2) - Math.Floor(WB.Windows(1).VisibleRange.Columns.Count / 2)))
                    WB.Windows(1).ScrollRow = CInt(Math.Max(1, r.Row + Math.Floor(r.Rows.Count / 2) - Math.Floor(WB.Windows(1).VisibleRange.Rows.Count / 2)))
                End If
                If selectRange Then
                    r.Select()
                End If
            End If
            Exit Try
        Catch ex As Exception
            'do nothing
        Finally
            epm.RestoreEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Activates the chart's sheet and chart object, then scrolls them into view. The chart's
    ''' parent is cast to ChartObject, so this applies to embedded charts, and any exception is
    ''' swallowed.
    ''' </summary>
    Public Sub ScrollToChart(WB As Workbook, Address As String)
        Dim epm As New ApplicationFunctions.ExcelProcessingMode(WB.Application)
        Try
            epm.DisableEvents()
            Dim c As Chart = GetChartFromString(WB, Address)
            If Not IsNothing(c) Then
                Dim co As ChartObject = CType(c.Parent, ChartObject)
                Dim ws As Worksheet = CType(co.Parent, Worksheet)
                ws.Activate()
                co.Activate()
                ' The chart's position and size are scaled by the window zoom before
                ' ScrollIntoView, so at 150% a Left of 100 becomes 150.
                Dim zm As Double = CDbl(CInt(WB.Windows(1).Zoom) / 100) 'Zoom is [%] for VBA on ActiveWindow..
                WB.Windows(1).ScrollIntoView(CInt(co.Left * zm), CInt(co.Top * zm), CInt(co.Width * zm), CInt(co.Height * zm))
                MarshalHelper.Release(c)
            End If
        Catch ex As Exception
            'do nothing
        Finally
            epm.RestoreEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the text form. A trailing "!" marks a chart sheet, which is only activated.
    ''' Other text is resolved as a range and scrolled to, and if that fails it is treated as an
    ''' embedded chart reference.
    ''' </summary>
    Public Sub ScrollToRange(WB As Workbook, Address As String, Optional ByVal selectRange As Boolean = False)
        If Address.EndsWith("!") Then '.Charts formula Should never appear in spreadsheet, just for calculating the value
            Dim epm As New ApplicationFunctions.ExcelProcessingMode(WB.Application)
            Try
                epm.DisableEvents()
                Dim c As Chart = GetChartFromString(WB, Address)
                c.Activate()
                MarshalHelper.Release(c)
            Catch ex As Exception
                'do nothing
            Finally
                epm.RestoreEvents()
            End Try
        Else
            Dim r As Range = GetRangeFromString(WB, Address)
            If Not IsNothing(r) Then
                ScrollToRange(WB, r, selectRange)
            Else
                ScrollToChart(WB, Address)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a temporary glowing rectangle over the range and removes it shortly after. The first
    ''' tick of the 20 ms timer stops the timer, so the fade runs once: ten steps raise the glow
    ''' transparency from 0.1 to 1.0 with 50 ms pauses, about half a second in total, and then the
    ''' shape is deleted. The fade runs on the thread that created the timer, with Sleep between
    ''' steps.
    ''' </summary>
    Public Sub HighliteRange(rng As Range)
        If IsNothing(rng) Then Return
        Dim t As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 20)}
        Dim rngShape As Shape = DrawShapeAroundCell(rng)
        AddHandler t.Tick, Sub()
                               t.Stop()
                               For i As Integer = 1 To 10
                                   rngShape.Glow.Transparency = CSng(i / 10)
                                   Threading.Thread.Sleep(50)
                               Next
                               rngShape.Delete()
                           End Sub
        t.Start()
    End Sub

    Public Function IsNamedRange(wb As Workbook, name As String) As Boolean
        Return Not IsNothing(GetNamedRangeByName(wb, name))
    End Function

    ''' <summary>
    ''' The table name is the text before the first "[", or the whole text if there is none, so both
    ''' "Sales[Qty]" and "Sales" test whether a table named Sales exists.
    ''' </summary>
    Public Function IsTableReference(wb As Workbook, Input As String) As Boolean
        Dim lstName As String
        If Input.Contains("[") Then
            lstName = Input.Substring(0, Input.IndexOf("["))
        Else
            lstName = Input
        End If
        Return Not IsNothing(ListObjectFunctions.GetListObjectInWorkbook(wb, lstName))
    End Function

    Public Function IsPivotFieldRefrence(wb As Workbook, Input As String) As Boolean
        Return Not IsNothing(PivotTableFunctions.GetPivotFieldInWorkbook(wb, Input, ConstPivotDelimSheet, ConstPivotDelimLeft, ConstPivotDelimRight))
    End Function

    ''' <summary>
    ''' Returns a range that starts at target's top-left cell and takes sizePattern's row and column
    ''' counts, so target D5 with pattern A1:C2 gives D5:F6.
    ''' </summary>
    Public Function ResizeRange(ByRef target As Range, ByRef sizePattern As Range) As Range
        Dim rngRows As Range = sizePattern.Rows
        Dim rngColumns As Range = sizePattern.Columns
        Dim rngStart As Range = target.Cells(1, 1)
        ResizeRange = rngStart.Resize(rngRows.Count, rngColumns.Count)
        MarshalHelper.Release(rngRows)
        MarshalHelper.Release(rngColumns)
        MarshalHelper.Release(rngStart)
    End Function

    ''' <summary>
    ''' Maps each of the eight listed error codes to the name returned beside it; any unlisted code
    ''' gives Nothing.
    ''' </summary>
    Public Function GetFormulaErrorName(ByVal errNum As Integer) As String
        Select Case errNum
            Case -2146826281
                Return "ErrDiv0"
            Case -2146826245
                Return "ErrGettingData"
            Case -2146826246
                Return "ErrNA"
            Case -2146826259
                Return "ErrName"
            Case -2146826288
                Return "ErrNull"
            Case -2146826252
                Return "errNum"
            Case -2146826265
                Return "ErrRef"
            Case -2146826273
                Return "ErrValue"
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Returns a 2-D array for any range so callers need not special-case a single cell. A single
    ''' cell is wrapped as a 1x1 array with 0-based bounds, while several cells return Excel's
    ''' Value2 array, whose bounds start at 1, so callers iterate with LBound and UBound.
    ''' </summary>
    Public Function GetValue2Array(ByVal r As Range) As Object(,)
        If IsNothing(r) Then Return Nothing
        If r.Cells.Count = 1 Then
            Return New Object(,) {{r.Cells.Value2}}
        Else
            Return CType(r.Cells.Value2, Object(,))
        End If
    End Function

    ''' <summary>
    ''' Adds a rectangle with the range's position and size on its sheet. It is fully transparent
    ''' inside, with a yellow 1.5-point outline and a yellow glow of radius 8. The caller owns the
    ''' shape; HighliteRange deletes it after its fade.
    ''' </summary>
    Public Function DrawShapeAroundCell(r As Range) As Shape
        Dim shp As Shape = r.Worksheet.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, r.Left, r.Top, r.Width, r.Height)
        ' Format the shape to your liking
        shp.Fill.Transparency = 1
        With shp.Line
            .ForeColor.RGB = RGB(255, 255, 0)
            .Transparency = 0
            .Weight = 1.5
        End With
        With shp.Glow
            .Color.RGB = RGB(255, 255, 0)
            .Color.TintAndShade = 0
            .Color.Brightness = 0
            .Transparency = 0.40000004
            .Radius = 8
        End With
        Return shp
    End Function

    ''' <summary>
    ''' Each value is converted to text for String.IsNullOrEmpty, so Nothing and empty text count as
    ''' empty, while 0 or FALSE do not. A Nothing range counts as empty, and for several cells any
    ''' single non-empty value makes the result False.
    ''' </summary>
    Public Function RangeIsEmpty(rng As Range) As Boolean
        If IsNothing(rng) Then Return True
        If rng.Cells.Count = 1 Then
            Return String.IsNullOrEmpty(rng.Value2)
        Else
            For Each cell In CType(rng.Value2, Object(,))
                If Not String.IsNullOrEmpty(cell) Then Return False
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns one flag per cell, True meaning empty, in row-major order, so A1:B2 gives flags for
    ''' A1, B1, A2 and B2. A single cell yields a one-element array, and a Nothing range yields
    ''' Nothing.
    ''' </summary>
    Public Function GetRangeIsEmptyVector(rng As Range) As Boolean()
        If IsNothing(rng) Then Return Nothing
        If rng.Cells.Count = 1 Then
            Return {String.IsNullOrEmpty(rng.Value2)}
        Else
            Dim c As Integer = 0
            Dim v(0 To rng.Cells.Count - 1) As Boolean
            For Each cell In CType(rng.Value2, Object(,))
                v(c) = String.IsNullOrEmpty(cell)
                c += 1
            Next
            Return v
        End If
    End Function

    ''' <summary>
    ''' Returns the bounding rectangle of two ranges on the same sheet: B2:C3 and E5 give rows 2 to
    ''' 5 and columns 2 to 5, which is B2:E5. If either range is Nothing, the other is returned.
    ''' Ranges on different sheets, compared by sheet name, give Nothing.
    ''' </summary>
    Public Function CombineRanges(ByRef r1 As Range, ByRef r2 As Range) As Range
        If r1 Is Nothing Then Return r2
        If r2 Is Nothing Then Return r1
        If r1.Worksheet.Name = r2.Worksheet.Name Then
            Dim firstR As Integer = Math.Min(r1.Row, r2.Row)
            Dim firstC As Integer = Math.Min(r1.Column, r2.Column)
            Dim lastC As Integer = Math.Max(r1.Column + r1.Columns.Count - 1,
                                            r2.Column + r2.Columns.Count - 1)
            Dim lastR As Integer = Math.Max(r1.Row + r1.Rows.Count - 1,
                                            r2.Row + r2.Rows.Count - 1)
            Return CType(r1.Worksheet.Cells(firstR, firstC),
                         Range).Resize(lastR - firstR + 1,
                                       lastC - firstC + 1)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' For each sorted position, returns the 0-based row-major index of the cell that belongs
    ''' there; each value's position is the count of values that sort ahead of it. Ascending {3, 1,
    ''' 2} gives {1, 2, 0}. With ties, ascending order puts later duplicates first and descending
    ''' order keeps earlier ones first. Blank cells are neither ranked nor counted, so the trailing
    ''' slots stay -1. Values are compared through CDbl.
    ''' </summary>
    Function GetOrderIndicesFromRange(r As Range, so As XlSortOrder) As Integer()
        ' A single cell gives the one-element array {0}.
        If r.Cells.Count = 1 Then Return New Integer(0) {}
        Dim vals = CType(r.Value2, Object(,))
        Dim result(0 To r.Cells.Count - 1) As Integer
        For i = LBound(result, 1) To UBound(result, 1) : result(i) = -1 : Next
        Dim k As Integer = 1
        For Each v1 In vals
            Dim c As Integer = 0
            Dim l As Integer = 1
            For Each v2 In vals
                If Not IsNothing(v1) AndAlso Not IsNothing(v2) Then
                    If so = XlSortOrder.xlDescending Then
                        If CDbl(v1) < CDbl(v2) Then
                            c += 1
                        ElseIf CDbl(v1) = CDbl(v2) And k > l Then
                            c += 1
                        End If
                    Else
                        If CDbl(v1) > CDbl(v2) Then
                            c += 1
                        ElseIf CDbl(v1) = CDbl(v2) And k < l Then
                            c += 1
                        End If
                    End If
                End If
                l += 1
            Next
            If Not IsNothing(v1) Then result(c) = k - 1
            k += 1
        Next
        Return result
    End Function

End Module
