' Reads the data ranges behind chart series and works out whether a chart plots its series by rows
' or by columns. Each series formula is split into name, x-value and y-value parts, and each part
' is resolved to a workbook range. The shape of those ranges decides the orientation of each
' series. When a chart reports no PlotBy value, ChartPlotByForAxis combines these per-series
' answers for one axis group, and throws XlRowColUnclearException if they disagree or none can be
' decided.
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Public Class ChartHelper

    '''<summary>
    ''' shows whether or not the given chart has a secondary x or y axis
    '''</summary>
    Public Shared Function ChartHasSecondaryAxis(ch As Chart) As Boolean
        Return CBool(ch.HasAxis(XlAxisType.xlCategory, XlAxisGroup.xlSecondary)) OrElse CBool(ch.HasAxis(XlAxisType.xlValue, XlAxisGroup.xlSecondary))
    End Function


    ''' <summary>
    ''' returns the correct plotby value for the specified axis
    ''' </summary>
    Public Shared Function ChartPlotByForAxis(ch As Chart, ag As XlAxisGroup, wb As Workbook) As XlRowCol
        ' A PlotBy of 0 is treated as unset, and only then is the orientation rebuilt from the
        ' series on the requested axis group; errors from ChartPlotByForSeries propagate.
        If ch.PlotBy = 0 Then
            Dim testingrows As Boolean = False
            Dim testingcolumns As Boolean = False
            For Each se As Series In ch.FullSeriesCollection
                If se.AxisGroup = ag Then
                    Dim nameRange As Range = Nothing
                    Dim yValueRange As Range = Nothing
                    Dim xValueRange As Range = Nothing
                    GetChartRangesForSeries(se, wb, nameRange, yValueRange, xValueRange)
                    Dim x As XlRowCol = ChartPlotByForSeries(yValueRange, xValueRange)
                    Select Case x
                        Case XlRowCol.xlRows
                            testingrows = True
                        Case XlRowCol.xlColumns
                            testingcolumns = True
                    End Select
                End If
            Next
            ' Exactly one orientation must have been seen: both flags set means mixed series,
            ' neither means no usable series on this axis group, and both cases throw.
            If testingcolumns And Not testingrows Then
                Return XlRowCol.xlColumns
            ElseIf Not testingcolumns And testingrows Then
                Return XlRowCol.xlRows
            Else
                Throw New XlRowColUnclearException()
            End If
        End If
        Return ch.PlotBy
    End Function

    ''' <summary>
    ''' extracts the ranges out of the formula of a series
    ''' </summary>
    Public Shared Sub GetChartRangesForSeries(se As Series, wb As Workbook, ByRef nameRange As Range, ByRef yValueRange As Range, ByRef xValueRange As Range)
        ' Takes the text after the first opening parenthesis minus the final character and splits
        ' it on commas; =SERIES(A,B,C,1) gives A, B, C and 1, so part 0 is the name, part 1 the x
        ' values and part 2 the y values.
        Dim formulaparts() As String = se.Formula.Substring(se.Formula.IndexOf("(") + 1, se.Formula.Length - se.Formula.IndexOf("(") - 2).Split(","c)
        nameRange = GetChartDataRange(wb, formulaparts(0))
        xValueRange = GetChartDataRange(wb, formulaparts(1))
        yValueRange = GetChartDataRange(wb, formulaparts(2))
    End Sub

    ''' <summary>
    ''' Same parsing for a PowerPoint chart series, with addresses still resolved against the given
    ''' Excel workbook.
    ''' </summary>
    Public Shared Sub GetChartRangesForSeries(se As Microsoft.Office.Interop.PowerPoint.Series, wb As Workbook, ByRef nameRange As Range, ByRef yValueRange As Range, ByRef xValueRange As Range)
        Dim formulaparts() As String = se.Formula.Substring(se.Formula.IndexOf("(") + 1, se.Formula.Length - se.Formula.IndexOf("(") - 2).Split(","c)
        nameRange = GetChartDataRange(wb, formulaparts(0))
        xValueRange = GetChartDataRange(wb, formulaparts(1))
        yValueRange = GetChartDataRange(wb, formulaparts(2))
    End Sub

    ''' <summary>
    ''' takes the y-value range and then the x-value range, if known, and attempts to deduct what the plotby value should be
    ''' </summary>
    ''' <param name="yValueRange"></param>
    ''' <param name="xValueRange"></param>
    ''' <returns></returns>
    Public Shared Function ChartPlotByForSeries(yValueRange As Range, Optional xValueRange As Range = Nothing) As XlRowCol
        If Not IsNothing(yValueRange) Then
            ' A multi-cell y range decides by its shape: B2:E2 has one row and gives xlRows, while
            ' B2:B5 or B2:C5 gives xlColumns.
            If yValueRange.Rows.Count > 1 OrElse yValueRange.Columns.Count > 1 Then
                If yValueRange.Rows.Count = 1 Then
                    Return XlRowCol.xlRows
                Else
                    Return XlRowCol.xlColumns
                End If
            Else
                ' A single y cell needs the x range: x starting in row 3 with y in row 2 gives
                ' xlRows, and an x range not below the y cell gives xlColumns.
                If Not IsNothing(xValueRange) Then
                    If CType(xValueRange.Rows(1), Range).Row > CType(yValueRange.Rows(1), Range).Row Then
                        Return XlRowCol.xlRows
                    Else
                        Return XlRowCol.xlColumns
                    End If
                Else
                    Throw New XlRowColUnclearException()
                End If
            End If
        Else
            Throw New XlRowColUnclearException()
        End If
    End Function


    Public Shared Function GetChartDataRange(ByRef wb As Workbook, formulaPart As String) As Range
        ' A leading parenthesis or brace and a trailing brace are stripped after trimming; an
        ' empty remainder yields Nothing instead of a range.
        If formulaPart.Trim.StartsWith("(") Or formulaPart.Trim.StartsWith("{") Then formulaPart = formulaPart.Trim.Substring(1)
        If formulaPart.Trim.EndsWith("}") Or formulaPart.Trim.EndsWith("}") Then formulaPart = formulaPart.Trim.Substring(0, formulaPart.Trim.Length - 1)
        If formulaPart.Length > 0 Then
            Return GetRangeFromString(wb, formulaPart)
        Else
            Return Nothing
        End If
    End Function


End Class
