' Stand-in for the Excel object model (Microsoft.Office.Interop.Excel): cell formatting as a range
' shows it (Font, Characters, Interior, Borders, DisplayFormat, FormatConditions, merged areas,
' hidden rows and columns), read from the ClosedXML cells. No Excel runs here: conditional formats
' are not evaluated, so a range's DisplayFormat is its own format.
Imports System.Globalization
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Range

        Private ReadOnly Property FirstCell As IXLCell
            Get
                Return Sheet.XL.Cell(Row, Column)
            End Get
        End Property

        ''' <summary>The first cell's font; a property its rich-text runs differ in reads DBNull.</summary>
        Public ReadOnly Property Font As Font
            Get
                ' Only the first cell is read; Excel's Range.Font covers every cell of the range
                ' and returns Null for a property the cells differ in.
                Dim c As IXLCell = FirstCell
                If c.HasRichText Then Return New Font(c.GetRichText().Cast(Of IXLFontBase))
                Return New Font({CType(c.Style.Font, IXLFontBase)})
            End Get
        End Property

        ''' <summary>The characters Start..Start+Length-1 of the first cell's text (all for -1).</summary>
        Public ReadOnly Property Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Get
                Return New Characters(FirstCell, If(Start Is Nothing, -1, CInt(Start)), If(Length Is Nothing, -1, CInt(Length)))
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                ' Only the first cell's fill is read, where Excel reports Null for a fill property
                ' the range's cells differ in.
                Return New Interior(FirstCell.Style.Fill)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                ' Only the first cell's borders are read; in Excel, the edges of Borders belong to
                ' the whole range, so xlEdgeRight and xlEdgeBottom refer to its last column and
                ' row.
                Return New Borders(FirstCell.Style.Border)
            End Get
        End Property

        Public ReadOnly Property DisplayFormat As DisplayFormat
            Get
                Return New DisplayFormat(Me)
            End Get
        End Property

        ''' <summary>The conditional formats that cover the first cell.</summary>
        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Dim c As IXLCell = FirstCell
                Return New FormatConditions(Sheet.XL.ConditionalFormats.Where(Function(f) f.Ranges.Any(Function(r) r.Contains(c))).Count)
            End Get
        End Property

        Public ReadOnly Property MergeCells As Object
            Get
                ' Excel returns Null when the range holds both merged and unmerged cells; here
                ' only the first cell decides.
                Return FirstCell.IsMerged()
            End Get
        End Property

        Public ReadOnly Property MergeArea As Range
            Get
                Dim m As IXLRange = FirstCell.MergedRange()
                If m Is Nothing Then Return New Range(Sheet, Row, Column, Row, Column)
                Return New Range(Sheet, m.RangeAddress.FirstAddress.RowNumber, m.RangeAddress.FirstAddress.ColumnNumber, m.RangeAddress.LastAddress.RowNumber, m.RangeAddress.LastAddress.ColumnNumber)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, Blocks.Select(Function(b) New CellBlock(b.Top, 1, b.Bottom, XLHelper.MaxColumnNumber)).ToArray, RangeMode.Rows)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, Blocks.Select(Function(b) New CellBlock(1, b.Left, XLHelper.MaxRowNumber, b.Right)).ToArray, RangeMode.Columns)
            End Get
        End Property

        ''' <summary>Whether the first row (for whole rows) or column (otherwise) of the range is hidden.</summary>
        Public Property Hidden As Object
            Get
                ' Excel raises an error when Hidden is read on a range that is not whole rows or
                ' columns; here such a range reports its first column.
                If Column = 1 AndAlso Blocks(0).Right = XLHelper.MaxColumnNumber Then Return Sheet.XL.Row(Row).IsHidden
                Return Sheet.XL.Column(Column).IsHidden
            End Get
            Set(value As Object)
                For Each b As CellBlock In Blocks
                    If b.Left = 1 AndAlso b.Right = XLHelper.MaxColumnNumber Then
                        For r As Integer = b.Top To b.Bottom
                            If CBool(value) Then Sheet.XL.Row(r).Hide() Else Sheet.XL.Row(r).Unhide()
                        Next
                    Else
                        For c As Integer = b.Left To b.Right
                            If CBool(value) Then Sheet.XL.Column(c).Hide() Else Sheet.XL.Column(c).Unhide()
                        Next
                    End If
                Next
            End Set
        End Property

        Public Property ColumnWidth As Object
            Get
                ' Excel returns Null when the columns differ in width; here the first column's
                ' width is returned.
                Return Sheet.XL.Column(Column).Width
            End Get
            Set(value As Object)
                For Each b As CellBlock In Blocks
                    For c As Integer = b.Left To b.Right
                        Sheet.XL.Column(c).Width = CDbl(value)
                    Next
                Next
            End Set
        End Property

        Public Property NumberFormat As Object
            Get
                Dim fs As List(Of String) = Blocks.SelectMany(Function(b) Enumerable.Range(b.Top, b.RowCount).SelectMany(Function(r) Enumerable.Range(b.Left, b.ColumnCount).Select(Function(c) Sheet.XL.Cell(r, c).Style.NumberFormat.Format))).Distinct.ToList
                Return If(fs.Count = 1, CObj(If(fs(0) = "", "General", fs(0))), DBNull.Value)
            End Get
            Set(value As Object)
                For Each b As CellBlock In Blocks
                    For r As Integer = b.Top To b.Bottom
                        For c As Integer = b.Left To b.Right
                            Sheet.XL.Cell(r, c).Style.NumberFormat.Format = If(CStr(value) = "General", "", CStr(value))
                        Next
                    Next
                Next
            End Set
        End Property

        ''' <summary>The hyperlinks of the range's cells.</summary>
        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Dim links As New List(Of Hyperlink)
                For Each b As CellBlock In Blocks
                    For r As Integer = b.Top To b.Bottom
                        For c As Integer = b.Left To b.Right
                            Dim cell As IXLCell = Sheet.XL.Cell(r, c)
                            If cell.HasHyperlink Then links.Add(New Hyperlink(If(cell.GetHyperlink().IsExternal, cell.GetHyperlink().ExternalAddress.ToString, "")))
                        Next
                    Next
                Next
                Return New Hyperlinks(links)
            End Get
        End Property

        ''' <summary>Deletes the cells, shifting the cells right of them left or those below up.</summary>
        Public Function Delete(Optional Shift As Object = Nothing) As Object
            For Each b As CellBlock In Blocks.Reverse
                Dim r As IXLRange = Sheet.XL.Range(b.Top, b.Left, b.Bottom, b.Right)
                ' When Shift is omitted, Excel picks the direction from the range's shape; here
                ' cells shift up unless the range came from Columns.
                If _mode = RangeMode.Columns OrElse (Shift IsNot Nothing AndAlso CInt(Shift) = XlDeleteShiftDirection.xlShiftToLeft) Then
                    r.Delete(XLShiftDeletedCells.ShiftCellsLeft)
                Else
                    r.Delete(XLShiftDeletedCells.ShiftCellsUp)
                End If
            Next
            Return True
        End Function

        ''' <summary>Sorts the first block by the column (or row) Key1 lies in.</summary>
        Public Function Sort(Optional Key1 As Object = Nothing, Optional Order1 As Object = Nothing, Optional Orientation As Object = Nothing) As Object
            Dim b As CellBlock = Blocks(0)
            ' Key1 must be a Range here unless sorting by rows; Excel also accepts a text key, and
            ' Header and the further keys are not taken.
            Dim k As Range = CType(Key1, Range)
            Dim descending As Boolean = Order1 IsNot Nothing AndAlso CInt(Order1) = XlSortOrder.xlDescending
            Dim byRows As Boolean = Orientation IsNot Nothing AndAlso CInt(Orientation) = XlSortOrientation.xlSortRows
            Dim r As IXLRange = Sheet.XL.Range(b.Top, b.Left, b.Bottom, b.Right)
            If byRows Then
                r.SortLeftToRight(If(descending, ClosedXML.Excel.XLSortOrder.Descending, ClosedXML.Excel.XLSortOrder.Ascending))
            Else
                r.Sort(k.Column - b.Left + 1, If(descending, ClosedXML.Excel.XLSortOrder.Descending, ClosedXML.Excel.XLSortOrder.Ascending))
            End If
            Return True
        End Function

        ''' <summary>There is no clipboard here: nothing is copied.</summary>
        Public Function CopyPicture(Optional Appearance As Object = Nothing, Optional Format As Object = Nothing) As Object
            Return True
        End Function

        Public Function AutoFit() As Object
            For Each b As CellBlock In Blocks
                For c As Integer = b.Left To b.Right
                    ' Excel requires whole rows or columns and fits row heights for rows; here
                    ' every call fits the columns, whatever the range.
                    Sheet.XL.Column(c).AdjustToContents()
                Next
            Next
            Return True
        End Function

        ''' <summary>
        ''' Replaces What in the cells' values; with xlWhole only in cells whose whole value is
        ''' What. A text that is an error label (such as "#N/A") becomes that error.
        ''' </summary>
        Public Function Replace(What As Object, Replacement As Object, Optional LookAt As Object = Nothing) As Boolean
            Dim w As String = Convert.ToString(What, CultureInfo.InvariantCulture)
            Dim rep As String = Convert.ToString(Replacement, CultureInfo.InvariantCulture)
            Dim found As Boolean = False
            For Each b As CellBlock In Blocks
                For r As Integer = b.Top To b.Bottom
                    For c As Integer = b.Left To b.Right
                        Dim cell As IXLCell = Sheet.XL.Cell(r, c)
                        ' Formula cells are skipped, whereas Excel's Replace also replaces inside
                        ' formulas.
                        If cell.HasFormula Then Continue For
                        Dim v As String = cell.Value.ToString(CultureInfo.InvariantCulture)
                        Dim whole As Boolean = LookAt IsNot Nothing AndAlso CInt(LookAt) = XlLookAt.xlWhole
                        ' The match is case-sensitive here, and an omitted LookAt means part of
                        ' the value; when these are omitted, Excel takes MatchCase and LookAt from
                        ' the last search.
                        If If(whole, v = w, v.Contains(w)) Then
                            Dim t As String = If(whole, rep, v.Replace(w, rep))
                            Dim e As XLError
                            If t.StartsWith("#") AndAlso XLErrorParse(t, e) Then cell.Value = e Else cell.Value = t
                            found = True
                        End If
                    Next
                Next
            Next
            Return found
        End Function

        Private Shared Function XLErrorParse(t As String, ByRef e As XLError) As Boolean
            Dim names As New Dictionary(Of String, XLError) From {
                {"#DIV/0!", XLError.DivisionByZero}, {"#N/A", XLError.NoValueAvailable}, {"#NAME?", XLError.NameNotRecognized},
                {"#NULL!", XLError.NullValue}, {"#NUM!", XLError.NumberInvalid}, {"#VALUE!", XLError.IncompatibleValue}, {"#REF!", XLError.CellReference}}
            Return names.TryGetValue(t, e)
        End Function
    End Class

    Public Class Hyperlinks
        Inherits Microsoft.Office.Core.StandInCollection(Of Hyperlink)

        Friend Sub New(list As List(Of Hyperlink))
            MyBase.New(list)
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Hyperlink
            Get
                Return List(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class Hyperlink
        Friend Sub New(address As String)
            Me.Address = address
        End Sub

        Public ReadOnly Property Address As String
    End Class

    ''' <summary>A font read from one or more runs of text; a property they differ in reads DBNull.</summary>
    Public Class Font
        Public Property Name As Object
        Public Property Size As Object
        Public Property Bold As Object
        Public Property Italic As Object
        Public Property Underline As Object
        Public Property Strikethrough As Object
        Public Property Superscript As Object
        Public Property Subscript As Object
        Public Property Color As Object
        Public Property Shadow As Object

        Public Sub New()
        End Sub

        Friend Sub New(runs As IEnumerable(Of IXLFontBase))
            Dim fs As List(Of IXLFontBase) = runs.ToList
            If fs.Count = 0 Then Exit Sub
            Name = Same(fs, Function(f) CObj(f.FontName))
            Size = Same(fs, Function(f) CObj(f.FontSize))
            Bold = Same(fs, Function(f) CObj(f.Bold))
            Italic = Same(fs, Function(f) CObj(f.Italic))
            ' Accounting underlines read as single here, double accounting included, where Excel
            ' has its own accounting styles.
            Underline = Same(fs, Function(f) CObj(If(f.Underline = XLFontUnderlineValues.None, XlUnderlineStyle.xlUnderlineStyleNone,
                                                     If(f.Underline = XLFontUnderlineValues.Double, XlUnderlineStyle.xlUnderlineStyleDouble, XlUnderlineStyle.xlUnderlineStyleSingle))))
            Strikethrough = Same(fs, Function(f) CObj(f.Strikethrough))
            Superscript = Same(fs, Function(f) CObj(f.VerticalAlignment = XLFontVerticalTextAlignmentValues.Superscript))
            Subscript = Same(fs, Function(f) CObj(f.VerticalAlignment = XLFontVerticalTextAlignmentValues.Subscript))
            Color = Same(fs, Function(f) CObj(CDbl(ToRgb(f.FontColor))))
            Shadow = Same(fs, Function(f) CObj(f.Shadow))
        End Sub

        Private Shared Function Same(fs As List(Of IXLFontBase), pick As Func(Of IXLFontBase, Object)) As Object
            Dim first As Object = pick(fs(0))
            Return If(fs.All(Function(f) Equals(pick(f), first)), first, DBNull.Value)
        End Function

        ''' <summary>Excel's colour number (red + green * 256 + blue * 65536); theme colours read as black.</summary>
        Friend Shared Function ToRgb(c As XLColor) As Integer
            Try
                Dim d As System.Drawing.Color = c.Color
                Return d.R + d.G * 256 + d.B * 65536
            Catch ex As Exception
                Return 0
            End Try
        End Function
    End Class

    ''' <summary>Characters of a cell's text; their font is that of the rich-text runs they fall in.</summary>
    Public Class Characters
        Private ReadOnly _cell As IXLCell
        Private ReadOnly _start As Integer
        Private ReadOnly _length As Integer

        Friend Sub New(cell As IXLCell, start As Integer, length As Integer)
            _cell = cell
            _start = If(start < 1, 1, start)
            _length = length
        End Sub

        Public ReadOnly Property Text As String
            Get
                Dim t As String = _cell.GetFormattedString()
                If _start > t.Length Then Return ""
                Return If(_length < 0, t.Substring(_start - 1), t.Substring(_start - 1, Math.Min(_length, t.Length - _start + 1)))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Text.Length
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                If Not _cell.HasRichText Then Return New Font({CType(_cell.Style.Font, IXLFontBase)})
                Dim last As Integer = If(_length < 0, Integer.MaxValue, _start + _length - 1)
                Dim runs As New List(Of IXLFontBase)
                Dim pos As Integer = 1
                For Each run As IXLRichString In _cell.GetRichText()
                    If pos <= last AndAlso pos + run.Text.Length - 1 >= _start Then runs.Add(run)
                    pos += run.Text.Length
                Next
                Return New Font(runs)
            End Get
        End Property
    End Class

    Public Class Interior
        Private ReadOnly _fill As IXLFill

        Friend Sub New(fill As IXLFill)
            _fill = fill
        End Sub

        Public ReadOnly Property Pattern As Object
            Get
                ' Any fill pattern other than none reads as solid; Excel reports the actual
                ' pattern, such as xlGray50.
                Return If(_fill.PatternType = XLFillPatternValues.None, XlPattern.xlPatternNone, XlPattern.xlPatternSolid)
            End Get
        End Property

        Public ReadOnly Property Color As Object
            Get
                If _fill.PatternType = XLFillPatternValues.None Then Return CDbl(16777215)
                Return CDbl(Font.ToRgb(If(_fill.PatternType = XLFillPatternValues.Solid, _fill.BackgroundColor, _fill.PatternColor)))
            End Get
        End Property

        Public ReadOnly Property ColorIndex As Object
            Get
                ' A filled cell reads as automatic here; Excel returns the palette index of the
                ' fill colour.
                Return If(_fill.PatternType = XLFillPatternValues.None, XlColorIndex.xlColorIndexNone, XlColorIndex.xlColorIndexAutomatic)
            End Get
        End Property

        Public ReadOnly Property InvertIfNegative As Object = False

        ''' <summary>ClosedXML reads no gradient fills, so there is none.</summary>
        Public ReadOnly Property Gradient As Object = Nothing
    End Class

    Public Class LinearGradient
        Public Property Degree As Double
        Public ReadOnly Property ColorStops As New ColorStops
    End Class

    Public Class RectangularGradient
        Public Property RectangleTop As Double
        Public Property RectangleBottom As Double
        Public Property RectangleLeft As Double
        Public Property RectangleRight As Double
        Public ReadOnly Property ColorStops As New ColorStops
    End Class

    Public Class ColorStops
        Inherits Microsoft.Office.Core.StandInCollection(Of ColorStop)

        Default Public ReadOnly Property Item(Index As Object) As ColorStop
            Get
                Return List(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class ColorStop
        Public Property Color As Object
        Public Property Position As Double
    End Class

    Public Class Borders
        Implements IEnumerable
        Private ReadOnly _border As IXLBorder

        Friend Sub New(border As IXLBorder)
            _border = border
        End Sub

        Default Public ReadOnly Property Item(Index As XlBordersIndex) As Border
            Get
                Select Case Index
                    Case XlBordersIndex.xlEdgeLeft : Return New Border(_border.LeftBorder, _border.LeftBorderColor)
                    Case XlBordersIndex.xlEdgeRight : Return New Border(_border.RightBorder, _border.RightBorderColor)
                    Case XlBordersIndex.xlEdgeTop : Return New Border(_border.TopBorder, _border.TopBorderColor)
                    Case XlBordersIndex.xlEdgeBottom : Return New Border(_border.BottomBorder, _border.BottomBorderColor)
                    ' Every other index, including the inside borders, reads the diagonal border;
                    ' Excel keeps inside and diagonal borders apart.
                    Case Else : Return New Border(_border.DiagonalBorder, _border.DiagonalBorderColor)
                End Select
            End Get
        End Property

        Public ReadOnly Property Count As Integer = 4

        ''' <summary>The four edges' common value, DBNull where they differ.</summary>
        Private Function Edges(pick As Func(Of Border, Object)) As Object
            Dim vs As List(Of Object) = Me.Cast(Of Border).Select(pick).ToList
            Return If(vs.All(Function(v) Equals(v, vs(0))), vs(0), DBNull.Value)
        End Function

        Public ReadOnly Property LineStyle As Object
            Get
                Return Edges(Function(b) b.LineStyle)
            End Get
        End Property

        Public ReadOnly Property Weight As Object
            Get
                Return Edges(Function(b) b.Weight)
            End Get
        End Property

        Public ReadOnly Property Color As Object
            Get
                Return Edges(Function(b) b.Color)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return {Item(XlBordersIndex.xlEdgeLeft), Item(XlBordersIndex.xlEdgeTop), Item(XlBordersIndex.xlEdgeBottom), Item(XlBordersIndex.xlEdgeRight)}.GetEnumerator
        End Function
    End Class

    Public Class Border
        Friend Sub New(style As XLBorderStyleValues, color As XLColor)
            Select Case style
                Case XLBorderStyleValues.None : LineStyle = XlLineStyle.xlLineStyleNone
                Case XLBorderStyleValues.Dashed, XLBorderStyleValues.MediumDashed : LineStyle = XlLineStyle.xlDash
                Case XLBorderStyleValues.Dotted, XLBorderStyleValues.Hair : LineStyle = XlLineStyle.xlDot
                Case XLBorderStyleValues.Double : LineStyle = XlLineStyle.xlDouble
                ' Dash-dot styles read as continuous here, though Excel has xlDashDot,
                ' xlDashDotDot and xlSlantDashDot.
                Case Else : LineStyle = XlLineStyle.xlContinuous
            End Select
            Select Case style
                Case XLBorderStyleValues.Hair : Weight = XlBorderWeight.xlHairline
                Case XLBorderStyleValues.Medium, XLBorderStyleValues.MediumDashed, XLBorderStyleValues.MediumDashDot, XLBorderStyleValues.MediumDashDotDot : Weight = XlBorderWeight.xlMedium
                Case XLBorderStyleValues.Thick : Weight = XlBorderWeight.xlThick
                Case Else : Weight = XlBorderWeight.xlThin
            End Select
            Me.Color = CDbl(Font.ToRgb(color))
            ColorIndex = If(style = XLBorderStyleValues.None, XlColorIndex.xlColorIndexNone, XlColorIndex.xlColorIndexAutomatic)
        End Sub

        Public Property LineStyle As Object
        Public Property Weight As Object
        Public Property Color As Object
        Public Property ColorIndex As Object
    End Class

    ''' <summary>The format a range shows; without a conditional-format engine, its own format.</summary>
    Public Class DisplayFormat
        Private ReadOnly _range As Range

        Friend Sub New(r As Range)
            _range = r
        End Sub

        Public ReadOnly Property Font As Font
            Get
                Return _range.Font
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return _range.Interior
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return _range.Borders
            End Get
        End Property

        Public ReadOnly Property Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Get
                Return _range.Characters(Start, Length)
            End Get
        End Property
    End Class

    Public Class FormatConditions
        Friend Sub New(n As Integer)
            Count = n
        End Sub

        Public ReadOnly Property Count As Integer
    End Class

End Namespace
