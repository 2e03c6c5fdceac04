' Stand-in for the Excel object model (Microsoft.Office.Interop.Excel): Range and Areas. A range is
' one or more blocks of cells on a stand-in worksheet; its cells are the ClosedXML worksheet's cells.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>Rows Top..Bottom and columns Left..Right, 1-based and inclusive.</summary>
    Friend Structure CellBlock
        Public Top As Integer
        Public Left As Integer
        Public Bottom As Integer
        Public Right As Integer

        Public Sub New(t As Integer, l As Integer, b As Integer, r As Integer)
            Top = t : Left = l : Bottom = b : Right = r
        End Sub

        Public ReadOnly Property RowCount As Integer
            Get
                Return Bottom - Top + 1
            End Get
        End Property

        Public ReadOnly Property ColumnCount As Integer
            Get
                Return Right - Left + 1
            End Get
        End Property

        ''' <summary>The overlap of two blocks, or Nothing when they do not meet.</summary>
        Public Function Intersect(o As CellBlock) As CellBlock?
            Dim b As New CellBlock(Math.Max(Top, o.Top), Math.Max(Left, o.Left), Math.Min(Bottom, o.Bottom), Math.Min(Right, o.Right))
            If b.Top > b.Bottom OrElse b.Left > b.Right Then Return Nothing
            Return b
        End Function
    End Structure

    Friend Enum RangeMode
        Cells
        Rows
        Columns
    End Enum

    Partial Public Class Range
        Implements IEnumerable

        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Blocks As CellBlock()
        Private ReadOnly _mode As RangeMode

        Friend Sub New(sheet As Worksheet, blocks As CellBlock(), Optional mode As RangeMode = RangeMode.Cells)
            Me.Sheet = sheet
            Me.Blocks = blocks
            _mode = mode
        End Sub

        Friend Sub New(sheet As Worksheet, top As Integer, left As Integer, bottom As Integer, right As Integer)
            Me.New(sheet, {New CellBlock(top, left, bottom, right)})
        End Sub

        Private ReadOnly Property First As CellBlock
            Get
                Return Blocks(0)
            End Get
        End Property

        Private Function Cell(r As Integer, c As Integer) As IXLCell
            Return Sheet.XL.Cell(r, c)
        End Function

        Public ReadOnly Property Application As Application
            Get
                Return Sheet.Application
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return First.Top
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return First.Left
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return CInt(CountLarge)
            End Get
        End Property

        Public ReadOnly Property CountLarge As Object
            Get
                Select Case _mode
                    Case RangeMode.Rows : Return CLng(First.RowCount)
                    Case RangeMode.Columns : Return CLng(First.ColumnCount)
                    Case Else : Return Blocks.Sum(Function(b) CLng(b.RowCount) * b.ColumnCount)
                End Select
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, Blocks, RangeMode.Cells)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Blocks, RangeMode.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Blocks, RangeMode.Columns)
            End Get
        End Property

        Public ReadOnly Property Areas As Areas
            Get
                Return New Areas(Me)
            End Get
        End Property

        ''' <summary>
        ''' Cells(row, column) counts from the range's top-left cell and may leave the range.
        ''' With one index: the n-th cell (row by row), or the n-th row or column of Rows/Columns.
        ''' </summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Dim f As CellBlock = First
                If Not IsOmitted(ColumnIndex) Then
                    Dim c As Integer = If(TypeOf ColumnIndex Is String, ColumnNumber(CStr(ColumnIndex)), CInt(ColumnIndex))
                    Return New Range(Sheet, f.Top + CInt(RowIndex) - 1, f.Left + c - 1, f.Top + CInt(RowIndex) - 1, f.Left + c - 1)
                End If
                Dim i As Integer = CInt(RowIndex) - 1
                Select Case _mode
                    Case RangeMode.Rows
                        Return New Range(Sheet, f.Top + i, f.Left, f.Top + i, f.Right)
                    Case RangeMode.Columns
                        Return New Range(Sheet, f.Top, f.Left + i, f.Bottom, f.Left + i)
                    Case Else
                        Dim r As Integer = f.Top + i \ f.ColumnCount
                        Dim c As Integer = f.Left + i Mod f.ColumnCount
                        Return New Range(Sheet, r, c, r, c)
                End Select
            End Get
        End Property

        ''' <summary>Value2 without dates: numbers as Double, dates as serial numbers.</summary>
        Public Property Value2 As Object
            Get
                Return ReadValues(True)
            End Get
            Set(value As Object)
                WriteValues(value)
            End Set
        End Property

        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                ' RangeValueDataType is ignored; for its XML types, Excel returns the range as XML
                ' text instead of values.
                Return ReadValues(False)
            End Get
            Set(value As Object)
                WriteValues(value)
            End Set
        End Property

        Public ReadOnly Property Text As Object
            Get
                ' Only the first cell's text is read; Excel returns Null when the range's cells
                ' show different text.
                Return Cell(First.Top, First.Left).GetFormattedString(CultureInfo.CurrentCulture)
            End Get
        End Property

        ''' <summary>"=..." for a formula cell, else the constant as text; an array for several cells.</summary>
        Public Property Formula As Object
            Get
                Dim f As CellBlock = First
                If f.RowCount = 1 AndAlso f.ColumnCount = 1 Then Return CellFormula(Cell(f.Top, f.Left))
                Dim a As Array = Array.CreateInstance(GetType(Object), {f.RowCount, f.ColumnCount}, {1, 1})
                For r As Integer = 1 To f.RowCount
                    For c As Integer = 1 To f.ColumnCount
                        a.SetValue(CellFormula(Cell(f.Top + r - 1, f.Left + c - 1)), r, c)
                    Next
                Next
                Return a
            End Get
            Set(value As Object)
                WriteValues(value)
            End Set
        End Property

        ''' <summary>True when every cell holds a formula, False when none does, DBNull when mixed.</summary>
        Public ReadOnly Property HasFormula As Object
            Get
                Dim withFormula As Integer = 0
                Dim total As Integer = 0
                For Each c As IXLCell In AllCells()
                    total += 1
                    If c.HasFormula Then withFormula += 1
                Next
                If withFormula = 0 Then Return False
                If withFormula = total Then Return True
                Return DBNull.Value
            End Get
        End Property

        Public ReadOnly Property Address(Optional RowAbsolute As Boolean = True,
                                         Optional ColumnAbsolute As Boolean = True,
                                         Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1,
                                         Optional External As Boolean = False,
                                         Optional RelativeTo As Object = Nothing) As String
            Get
                Dim baseRow As Integer = 1, baseCol As Integer = 1
                If TypeOf RelativeTo Is Range Then
                    baseRow = CType(RelativeTo, Range).Row : baseCol = CType(RelativeTo, Range).Column
                End If
                Dim parts As New List(Of String)
                For Each b As CellBlock In Blocks
                    If ReferenceStyle = XlReferenceStyle.xlR1C1 Then
                        parts.Add(BlockR1C1(b, RowAbsolute, ColumnAbsolute, baseRow, baseCol))
                    Else
                        parts.Add(BlockA1(b, RowAbsolute, ColumnAbsolute))
                    End If
                Next
                Dim s As String = String.Join(",", parts)
                If External Then
                    Dim book As String = Sheet.Parent.Name
                    Dim plain As Boolean = QuoteSheetName(book) = book AndAlso QuoteSheetName(Sheet.Name) = Sheet.Name
                    s = If(plain, "[" & book & "]" & Sheet.Name, "'[" & book.Replace("'", "''") & "]" & Sheet.Name.Replace("'", "''") & "'") & "!" & s
                End If
                Return s
            End Get
        End Property

        Public ReadOnly Property Offset(Optional RowOffset As Integer = 0, Optional ColumnOffset As Integer = 0) As Range
            Get
                Dim moved = Blocks.Select(Function(b) New CellBlock(b.Top + RowOffset, b.Left + ColumnOffset, b.Bottom + RowOffset, b.Right + ColumnOffset)).ToArray
                If moved.Any(Function(b) b.Top < 1 OrElse b.Left < 1 OrElse b.Bottom > MaxRow OrElse b.Right > MaxColumn) Then
                    Throw ExcelError.Create("Application-defined or object-defined error")
                End If
                Return New Range(Sheet, moved, _mode)
            End Get
        End Property

        ''' <summary>An omitted size keeps the range's own row or column count.</summary>
        Public ReadOnly Property Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Get
                Dim f As CellBlock = First
                Dim rows As Integer = If(IsOmitted(RowSize), f.RowCount, CInt(RowSize))
                Dim cols As Integer = If(IsOmitted(ColumnSize), f.ColumnCount, CInt(ColumnSize))
                If rows < 1 OrElse cols < 1 OrElse f.Top + rows - 1 > MaxRow OrElse f.Left + cols - 1 > MaxColumn Then
                    Throw ExcelError.Create("Application-defined or object-defined error")
                End If
                Return New Range(Sheet, f.Top, f.Left, f.Top + rows - 1, f.Left + cols - 1)
            End Get
        End Property

        ''' <summary>The defined name whose range is exactly this range; setting it defines a name.</summary>
        Public Property Name As Object
            Get
                For Each n As Name In Sheet.Parent.Names
                    Dim r As Range = n.TryRefersToRange()
                    If r IsNot Nothing AndAlso r.Sheet Is Sheet AndAlso r.Address() = Address() Then Return n
                Next
                Throw ExcelError.Create("Application-defined or object-defined error")
            End Get
            Set(value As Object)
                Sheet.Parent.Names.Add(CStr(value), "=" & QuoteSheetName(Sheet.Name) & "!" & Address())
            End Set
        End Property

        ''' <summary>The table that holds the range's top-left cell, or Nothing.</summary>
        Public ReadOnly Property ListObject As ListObject
            Get
                For Each lo As ListObject In Sheet.ListObjects
                    Dim b As CellBlock = lo.Range.First
                    If b.Intersect(New CellBlock(Row, Column, Row, Column)).HasValue Then Return lo
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Visible cells are all cells here (the stand-in hides none); blanks, constants and
        ''' formulas are looked up within the used range.
        ''' </summary>
        Public Function SpecialCells(Type As XlCellType, Optional Value As Object = Nothing) As Range
            ' Every cell is returned, including those in rows or columns hidden through Hidden,
            ' which Excel leaves out of xlCellTypeVisible.
            If Type = XlCellType.xlCellTypeVisible Then Return Me
            Dim used As Range = Sheet.UsedRange
            Dim found As New List(Of CellBlock)
            ' Only the range's own cells are searched; called on a single cell, Excel searches the
            ' whole used range.
            For Each b As CellBlock In Blocks
                Dim x As CellBlock? = b.Intersect(used.First)
                If Not x.HasValue Then Continue For
                For r As Integer = x.Value.Top To x.Value.Bottom
                    For c As Integer = x.Value.Left To x.Value.Right
                        Dim cl As IXLCell = Cell(r, c)
                        Dim hit As Boolean
                        Select Case Type
                            Case XlCellType.xlCellTypeBlanks : hit = Not cl.HasFormula AndAlso cl.Value.IsBlank
                            ' The Value argument is ignored, so constants and formulas of every
                            ' value type are found, where Excel can restrict them to numbers,
                            ' text, logicals or errors.
                            Case XlCellType.xlCellTypeConstants : hit = Not cl.HasFormula AndAlso Not cl.Value.IsBlank
                            Case XlCellType.xlCellTypeFormulas : hit = cl.HasFormula
                            Case Else : Throw ExcelError.Create("SpecialCells type not available in this stand-in")
                        End Select
                        ' Each found cell becomes its own area, whereas Excel joins adjacent
                        ' cells, so Areas.Count can be larger here.
                        If hit Then found.Add(New CellBlock(r, c, r, c))
                    Next
                Next
            Next
            If found.Count = 0 Then Throw ExcelError.Create("No cells were found.")
            Return New Range(Sheet, found.ToArray)
        End Function

        ''' <summary>The stand-in has no dynamic arrays, so no range spills.</summary>
        Public ReadOnly Property HasSpill As Object
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property SpillParent As Range
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property SpillingToRange As Range
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>Position and size in points, from the column widths and row heights.</summary>
        Public ReadOnly Property Left As Double
            Get
                Return Enumerable.Range(1, First.Left - 1).Sum(Function(c) ColumnPoints(c))
            End Get
        End Property

        Public ReadOnly Property Top As Double
            Get
                Return Enumerable.Range(1, First.Top - 1).Sum(Function(r) RowPoints(r))
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return Enumerable.Range(First.Left, First.ColumnCount).Sum(Function(c) ColumnPoints(c))
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Enumerable.Range(First.Top, First.RowCount).Sum(Function(r) RowPoints(r))
            End Get
        End Property

        Public Function [Select]() As Object
            Sheet.Activate()
            Sheet.Parent.Windows(1).Selection = Me
            Return True
        End Function

        Public Function Activate() As Object
            Return [Select]()
        End Function

        Public Function Calculate() As Object
            ' Recalculates the whole workbook, where Excel calculates only this range.
            Sheet.Parent.XL.RecalculateAllFormulas()
            Return True
        End Function

        Public Function ClearContents() As Object
            Return ClearCells(XLClearOptions.Contents)
        End Function

        Public Function ClearComments() As Object
            Return ClearCells(XLClearOptions.Comments)
        End Function

        Public Function ClearNotes() As Object
            Return ClearComments()
        End Function

        ''' <summary>The stand-in keeps no outline grouping, so there is nothing to clear.</summary>
        Public Function ClearOutline() As Object
            Return True
        End Function

        Public Function Clear() As Object
            Return ClearCells(XLClearOptions.All)
        End Function

        Private Function ClearCells(what As XLClearOptions) As Object
            For Each c As IXLCell In AllCells()
                c.Clear(what)
            Next
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim items As New List(Of Range)
            Select Case _mode
                Case RangeMode.Rows
                    For i As Integer = 1 To First.RowCount : items.Add(Item(i)) : Next
                Case RangeMode.Columns
                    For i As Integer = 1 To First.ColumnCount : items.Add(Item(i)) : Next
                Case Else
                    For Each b As CellBlock In Blocks
                        For r As Integer = b.Top To b.Bottom
                            For c As Integer = b.Left To b.Right
                                items.Add(New Range(Sheet, r, c, r, c))
                            Next
                        Next
                    Next
            End Select
            Return items.GetEnumerator
        End Function

#Region "Helpers"
        Private Iterator Function AllCells() As IEnumerable(Of IXLCell)
            For Each b As CellBlock In Blocks
                For r As Integer = b.Top To b.Bottom
                    For c As Integer = b.Left To b.Right
                        Yield Cell(r, c)
                    Next
                Next
            Next
        End Function

        ''' <summary>A scalar for one cell, else a 1-based 2-D array of the first block.</summary>
        Private Function ReadValues(asValue2 As Boolean) As Object
            Dim f As CellBlock = First
            If f.RowCount = 1 AndAlso f.ColumnCount = 1 Then Return ToExcelValue(Cell(f.Top, f.Left), asValue2)
            Dim a As Array = Array.CreateInstance(GetType(Object), {f.RowCount, f.ColumnCount}, {1, 1})
            For r As Integer = 1 To f.RowCount
                For c As Integer = 1 To f.ColumnCount
                    a.SetValue(ToExcelValue(Cell(f.Top + r - 1, f.Left + c - 1), asValue2), r, c)
                Next
            Next
            Return a
        End Function

        ''' <summary>An array fills the cells it covers; a scalar fills every cell.</summary>
        Private Sub WriteValues(v As Object)
            Dim a As Array = TryCast(v, Array)
            For Each b As CellBlock In Blocks
                For r As Integer = b.Top To b.Bottom
                    For c As Integer = b.Left To b.Right
                        If a Is Nothing Then
                            SetCell(Cell(r, c), v)
                        ElseIf a.Rank = 2 Then
                            Dim i As Integer = a.GetLowerBound(0) + r - b.Top
                            Dim j As Integer = a.GetLowerBound(1) + c - b.Left
                            If i <= a.GetUpperBound(0) AndAlso j <= a.GetUpperBound(1) Then SetCell(Cell(r, c), a.GetValue(i, j))
                        ElseIf r = b.Top Then
                            Dim j As Integer = a.GetLowerBound(0) + c - b.Left
                            If j <= a.GetUpperBound(0) Then SetCell(Cell(r, c), a.GetValue(j))
                        End If
                    Next
                Next
            Next
        End Sub

        ''' <summary>Text is taken as typed: "=..." is a formula, a number in text is a number.</summary>
        Friend Shared Sub SetCell(c As IXLCell, v As Object)
            If v Is Nothing OrElse TypeOf v Is DBNull Then
                c.Value = Blank.Value
            ElseIf TypeOf v Is String Then
                Dim s As String = CStr(v)
                Dim d As Double
                If s.StartsWith("=") AndAlso s.Length > 1 Then
                    c.FormulaA1 = s.Substring(1)
                ElseIf Double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then
                    c.Value = d
                Else
                    ' Text that Excel would take as a date or a logical such as TRUE, or that
                    ' starts with an apostrophe, is stored here as the text itself.
                    c.Value = s
                End If
            Else
                c.Value = XLCellValue.FromObject(v, CultureInfo.InvariantCulture)
            End If
        End Sub

        ''' <summary>Excel's error values as the Integer codes its interop hands out.</summary>
        Friend Function ToExcelValue(c As IXLCell, asValue2 As Boolean) As Object
            Dim v As XLCellValue = c.Value
            Select Case v.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Boolean : Return v.GetBoolean
                Case XLDataType.Number : Return v.GetNumber
                Case XLDataType.Text : Return v.GetText
                Case XLDataType.DateTime : Return If(asValue2, CObj(v.GetDateTime.ToOADate), CObj(v.GetDateTime))
                Case XLDataType.TimeSpan : Return v.GetTimeSpan.TotalDays
                Case XLDataType.Error
                    Select Case v.GetError
                        Case XLError.NullValue : Return -2146826288
                        Case XLError.DivisionByZero : Return -2146826281
                        Case XLError.IncompatibleValue : Return -2146826273
                        Case XLError.CellReference : Return -2146826265
                        Case XLError.NameNotRecognized : Return -2146826259
                        Case XLError.NumberInvalid : Return -2146826252
                        Case Else : Return -2146826246
                    End Select
            End Select
            Return Nothing
        End Function

        Private Function CellFormula(c As IXLCell) As String
            If c.HasFormula Then Return "=" & c.FormulaA1
            ' Date constants come out as serial numbers here; Excel's Formula gives them in date
            ' form.
            Dim v As Object = ToExcelValue(c, True)
            Return If(v Is Nothing, "", Convert.ToString(v, CultureInfo.InvariantCulture))
        End Function

        Private Function ColumnPoints(c As Integer) As Double
            Dim col As IXLColumn = Sheet.XL.Column(c)
            If col.IsHidden Then Return 0
            Return Math.Truncate(col.Width * 7 + 5) * 0.75
        End Function

        Private Function RowPoints(r As Integer) As Double
            Dim rw As IXLRow = Sheet.XL.Row(r)
            Return If(rw.IsHidden, 0, rw.Height)
        End Function

        Private Shared Function BlockA1(b As CellBlock, rowAbs As Boolean, colAbs As Boolean) As String
            Dim rp As String = If(rowAbs, "$", "")
            Dim cp As String = If(colAbs, "$", "")
            If b.Top = 1 AndAlso b.Bottom = MaxRow Then
                Return cp & ColumnLetters(b.Left) & ":" & cp & ColumnLetters(b.Right)
            ElseIf b.Left = 1 AndAlso b.Right = MaxColumn Then
                Return rp & b.Top & ":" & rp & b.Bottom
            End If
            Dim s As String = cp & ColumnLetters(b.Left) & rp & b.Top
            If b.RowCount > 1 OrElse b.ColumnCount > 1 Then s &= ":" & cp & ColumnLetters(b.Right) & rp & b.Bottom
            Return s
        End Function

        Private Shared Function BlockR1C1(b As CellBlock, rowAbs As Boolean, colAbs As Boolean, baseRow As Integer, baseCol As Integer) As String
            Dim rr = Function(r As Integer) If(rowAbs, "R" & r, If(r = baseRow, "R", "R[" & (r - baseRow) & "]"))
            Dim cc = Function(c As Integer) If(colAbs, "C" & c, If(c = baseCol, "C", "C[" & (c - baseCol) & "]"))
            ' Whole rows or columns are written with both row and column parts, such as
            ' R1C1:R3C16384, where Excel writes R1:R3 or C2:C4.
            Dim s As String = rr(b.Top) & cc(b.Left)
            If b.RowCount > 1 OrElse b.ColumnCount > 1 Then s &= ":" & rr(b.Bottom) & cc(b.Right)
            Return s
        End Function

#End Region
    End Class

    ''' <summary>A1 addresses: columns, sheet names, blocks.</summary>
    Friend Module ExcelAddress
        Friend Const MaxRow As Integer = 1048576
        Friend Const MaxColumn As Integer = 16384

        Friend Function ColumnLetters(c As Integer) As String
            Dim s As String = ""
            While c > 0
                Dim m As Integer = (c - 1) Mod 26
                s = ChrW(65 + m) & s
                c = (c - m - 1) \ 26
            End While
            Return s
        End Function

        Friend Function ColumnNumber(letters As String) As Integer
            Dim n As Integer = 0
            For Each ch As Char In letters.ToUpperInvariant
                n = n * 26 + (AscW(ch) - 64)
            Next
            Return n
        End Function

        ''' <summary>Quotes a sheet name the way Excel writes it in a reference.</summary>
        Friend Function QuoteSheetName(name As String) As String
            If Text.RegularExpressions.Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_.]*$") AndAlso ParseA1(name) Is Nothing Then Return name
            Return "'" & name.Replace("'", "''") & "'"
        End Function

        Private ReadOnly EndPattern As New Regex("^([A-Za-z]{1,3})?([0-9]{1,7})?$")

        ''' <summary>Blocks of an A1 address such as "$A$1:B2,C3", "A:C" or "2:4"; Nothing when it is none.</summary>
        Friend Function ParseA1(address As String) As CellBlock()
            If String.IsNullOrWhiteSpace(address) Then Return Nothing
            Dim result As New List(Of CellBlock)
            For Each part As String In address.Split(","c)
                Dim ends As String() = part.Trim.Replace("$", "").Split(":"c)
                If ends.Length > 2 Then Return Nothing
                Dim ms = ends.Select(Function(e) EndPattern.Match(e)).ToArray
                If ms.Any(Function(m) Not m.Success OrElse (Not m.Groups(1).Success AndAlso Not m.Groups(2).Success)) Then Return Nothing
                Dim a As Match = ms(0), z As Match = ms(ms.Length - 1)
                Dim hasCol As Boolean = a.Groups(1).Success, hasRow As Boolean = a.Groups(2).Success
                If z.Groups(1).Success <> hasCol OrElse z.Groups(2).Success <> hasRow Then Return Nothing
                If ends.Length = 1 AndAlso Not (hasCol AndAlso hasRow) Then Return Nothing
                Dim t As Integer = If(hasRow, CInt(a.Groups(2).Value), 1)
                Dim b As Integer = If(hasRow, CInt(z.Groups(2).Value), MaxRow)
                Dim l As Integer = If(hasCol, ColumnNumber(a.Groups(1).Value), 1)
                Dim r As Integer = If(hasCol, ColumnNumber(z.Groups(1).Value), MaxColumn)
                Dim blk As New CellBlock(Math.Min(t, b), Math.Min(l, r), Math.Max(t, b), Math.Max(l, r))
                If blk.Top < 1 OrElse blk.Bottom > MaxRow OrElse blk.Left < 1 OrElse blk.Right > MaxColumn Then Return Nothing
                result.Add(blk)
            Next
            Return result.ToArray
        End Function
    End Module

    Public Class Areas
        Implements IEnumerable

        Private ReadOnly _range As Range

        Friend Sub New(r As Range)
            _range = r
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _range.Blocks.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Range
            Get
                Return New Range(_range.Sheet, {_range.Blocks(Index - 1)})
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return _range
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(1, Count).Select(Function(i) Item(i)).GetEnumerator
        End Function
    End Class

End Namespace
