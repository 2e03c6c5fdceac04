' Stand-in for the Excel object model (Microsoft.Office.Interop.Excel): Application, workbooks,
' sheets, names, tables, pivot tables, windows, charts and shapes. No Excel runs here: a workbook
' is a ClosedXML workbook (read from and saved to real .xlsx files, formulas recalculated by
' ClosedXML); windows, charts and shapes are held in memory.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The errors Excel raises through COM.</summary>
    Friend Module ExcelError
        ''' <summary>
        ''' Handles here come from this counter, so the first one given out is 1001 and each next
        ''' one is 1 more. Excel's Hwnd is a real window handle.
        ''' </summary>
        Private _nextHwnd As Integer = 1000

        ''' <summary>A distinct handle for each stand-in window.</summary>
        Friend Function NextHwnd() As Integer
            Return Threading.Interlocked.Increment(_nextHwnd)
        End Function

        ''' <summary>0x800A03EC, the HRESULT Excel gives for a failed call.</summary>
        Friend Function Create(message As String) As COMException
            Return New COMException(message, &H800A03EC)
        End Function

        ''' <summary>DISP_E_BADINDEX, for a collection member that does not exist.</summary>
        Friend Function BadIndex() As COMException
            Return New COMException("Invalid index.", &H8002000B)
        End Function

        ''' <summary>An optional argument the caller left out.</summary>
        Friend Function IsOmitted(o As Object) As Boolean
            Return o Is Nothing OrElse TypeOf o Is System.Reflection.Missing
        End Function

        ''' <summary>Finds an item by 1-based number or by name (case-insensitive).</summary>
        Friend Function Pick(Of T)(items As IList(Of T), index As Object, getName As Func(Of T, String)) As T
            If TypeOf index Is String Then
                For Each it As T In items
                    If String.Equals(getName(it), CStr(index), StringComparison.OrdinalIgnoreCase) Then Return it
                Next
                Throw BadIndex()
            End If
            Dim i As Integer = CInt(index)
            If i < 1 OrElse i > items.Count Then Throw BadIndex()
            Return items(i - 1)
        End Function
    End Module

    <ComVisible(True), ProgId("Excel.Application")>
    Public Class Application
        Private _activeWorkbook As Workbook
        Friend BookCounter As Integer

        Public Sub New()
            Workbooks = New Workbooks(Me)
            Hwnd = ExcelError.NextHwnd()
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property Hwnd As Integer
        Public ReadOnly Property Name As String = "Microsoft Excel"
        ''' <summary>
        ''' Name and Version are fixed values here, so Version always reads "16.0". Excel reports
        ''' the version actually running.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public ReadOnly Property PathSeparator As String = IO.Path.DirectorySeparatorChar.ToString
        Public ReadOnly Property AutoRecover As New AutoRecover
        Public Property Visible As Boolean
        Public Property ScreenUpdating As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property Interactive As Boolean = True
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Public Property WindowState As XlWindowState = XlWindowState.xlNormal
        Public Property Caption As String = "Excel"
        Public ReadOnly Property COMAddIns As New Microsoft.Office.Core.COMAddIns()

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                If _activeWorkbook IsNot Nothing AndAlso Workbooks.List.Contains(_activeWorkbook) Then Return _activeWorkbook
                Return Workbooks.List.LastOrDefault
            End Get
        End Property

        Friend Sub SetActive(wb As Workbook)
            _activeWorkbook = wb
        End Sub

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return ActiveWorkbook?.Windows(1)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveWorkbook?.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property ActiveChart As Chart
            Get
                Return ActiveWorkbook?.ActiveChart
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                Return ActiveWindow?.Selection
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows(Workbooks.List.Select(Function(w) w.Windows(1)).ToList, Me)
            End Get
        End Property

        ''' <summary>The cells all ranges share, or Nothing; ranges on different sheets share none.</summary>
        Public Function Intersect(Arg1 As Range, Arg2 As Range, ParamArray more() As Object) As Range
            ' Excel raises error 1004 for ranges on different sheets instead of returning Nothing.
            Dim result As Range = Arg1
            For Each other As Range In {Arg2}.Concat(more.OfType(Of Range))
                If result Is Nothing OrElse other Is Nothing OrElse result.Sheet IsNot other.Sheet Then Return Nothing
                Dim blocks As New List(Of CellBlock)
                For Each a As CellBlock In result.Blocks
                    For Each b As CellBlock In other.Blocks
                        Dim x As CellBlock? = a.Intersect(b)
                        If x.HasValue Then blocks.Add(x.Value)
                    Next
                Next
                If blocks.Count = 0 Then Return Nothing
                result = New Range(result.Sheet, blocks.ToArray)
            Next
            Return result
        End Function

        ''' <summary>
        ''' The stand-in cannot run VBA, so every macro fails as one Excel cannot find.
        ''' </summary>
        Public Function Run(Macro As Object, ParamArray Args() As Object) As Object
            Throw ExcelError.Create("Cannot run the macro '" & CStr(Macro) & "'. The macro may not be available in this workbook or all macros may be disabled.")
        End Function

        ''' <summary>Recalculates the formulas of every open workbook.</summary>
        Public Sub Calculate()
            For Each wb As Workbook In Workbooks.List
                wb.XL.RecalculateAllFormulas()
            Next
        End Sub

        Public Sub Quit()
            ' Every workbook is closed without saving and without a prompt. Excel, with
            ' DisplayAlerts True, asks about each workbook with unsaved changes before it quits.
            For Each wb As Workbook In Workbooks.List.ToList
                wb.Close(False)
            Next
        End Sub
    End Class

    Public Class Workbooks
        Inherits Microsoft.Office.Core.StandInCollection(Of Workbook)
        Private ReadOnly _app As Application

        Friend Sub New(app As Application)
            MyBase.New(loopOverCopy:=True)
            _app = app
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return _app
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return _app
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                Return ExcelError.Pick(List, Index, Function(w) w.Name)
            End Get
        End Property

        ''' <summary>Reads the .xlsx at Filename; a workbook already open under that path is returned.</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing,
                             Optional IgnoreReadOnlyRecommended As Object = Nothing, Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing,
                             Optional Editable As Object = Nothing, Optional Notify As Object = Nothing, Optional Converter As Object = Nothing,
                             Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            ' Only Filename and ReadOnly are used. UpdateLinks, Password, Format and the other
            ' arguments are ignored, whereas Excel applies them.
            Dim full As String = IO.Path.GetFullPath(Filename)
            Dim known As Workbook = List.FirstOrDefault(Function(w) String.Equals(w.FullName, full, StringComparison.OrdinalIgnoreCase))
            If known IsNot Nothing Then Return known
            If Not IO.File.Exists(full) Then
                Throw ExcelError.Create("Sorry, we couldn't find " & Filename & ". Is it possible it was moved, renamed or deleted?")
            End If
            Dim xl As XLWorkbook
            Try
                xl = New XLWorkbook(full)
            Catch ex As Exception
                Throw ExcelError.Create("Excel cannot open the file '" & IO.Path.GetFileName(full) & "': " & ex.Message)
            End Try
            Dim wb As New Workbook(_app, xl, full)
            ' ReadOnly is only recorded, and Save and SaveAs below write the file regardless.
            ' Excel refuses to save a workbook opened read-only under its own name.
            wb.ReadOnly = Not IsOmitted([ReadOnly]) AndAlso CBool([ReadOnly])
            List.Add(wb)
            _app.SetActive(wb)
            Return wb
        End Function

        ''' <summary>A new workbook with one worksheet, named Book1, Book2, ... until saved.</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            ' Template is ignored: the new workbook always has one worksheet named Sheet1. Excel
            ' builds it from the given template file or sheet type.
            Dim xl As New XLWorkbook()
            xl.Worksheets.Add("Sheet1")
            _app.BookCounter += 1
            Dim wb As New Workbook(_app, xl, "Book" & _app.BookCounter)
            List.Add(wb)
            _app.SetActive(wb)
            Return wb
        End Function

        Public Sub Close()
            ' As with Quit, changes are dropped without a prompt, where Excel asks about unsaved
            ' workbooks.
            For Each wb As Workbook In List.ToList
                wb.Close(False)
            Next
        End Sub
    End Class

    Public Class Workbook
        Friend ReadOnly XL As XLWorkbook
        Private ReadOnly _app As Application
        Private _fullName As String
        Private ReadOnly _sheets As New Dictionary(Of IXLWorksheet, Worksheet)
        Friend ReadOnly ChartSheets As New List(Of Chart)
        Private ReadOnly _window As Window
        Private _activeSheet As Object
        Friend ActiveChartValue As Chart

        ''' <summary>fullName is a file path, or the bare name of a workbook never saved.</summary>
        Friend Sub New(app As Application, xl As XLWorkbook, fullName As String)
            _app = app
            Me.XL = xl
            _fullName = fullName
            _window = New Window(Me)
        End Sub

        ''' <summary>ClosedXML keeps no data connections, so a workbook has none.</summary>
        Public ReadOnly Property Connections As New Connections

        ''' <summary>With no connections to refresh, this recalculates the formulas.</summary>
        Public Sub RefreshAll()
            XL.RecalculateAllFormulas()
        End Sub

        Friend Function Wrap(ws As IXLWorksheet) As Worksheet
            Dim w As Worksheet = Nothing
            If Not _sheets.TryGetValue(ws, w) Then
                w = New Worksheet(Me, ws)
                _sheets(ws) = w
            End If
            Return w
        End Function

        Friend Function WorksheetList() As List(Of Worksheet)
            Return XL.Worksheets.OrderBy(Function(s) s.Position).Select(Function(s) Wrap(s)).ToList
        End Function

        Public ReadOnly Property Application As Application
            Get
                Return _app
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return _app
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(_fullName)
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return _fullName
            End Get
        End Property

        ''' <summary>The folder of the file; empty for a workbook never saved.</summary>
        Public ReadOnly Property Path As String
            Get
                If Not IO.Path.IsPathRooted(_fullName) Then Return ""
                Return IO.Path.GetDirectoryName(_fullName)
            End Get
        End Property

        Public Property [ReadOnly] As Boolean
        Public Property Saved As Boolean = True
        ''' <summary>
        ''' Fixed False and read-only here. In Excel, IsAddin can be set.
        ''' </summary>
        Public ReadOnly Property IsAddin As Boolean = False

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me, Function() WorksheetList().Cast(Of Object).ToList)
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                ' Chart sheets are listed after all worksheets here, whatever their tab position.
                ' Excel's Sheets follows the tab order.
                Return New Sheets(Me, Function() WorksheetList().Cast(Of Object).Concat(ChartSheets).ToList)
            End Get
        End Property

        Public ReadOnly Property Charts As Sheets
            Get
                Return New Sheets(Me, Function() ChartSheets.Cast(Of Object).ToList)
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return New Names(Me)
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows(New List(Of Window) From {_window}, Me)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                ' A workbook read from a file starts on its first worksheet here, not on the sheet
                ' that was active when it was saved, as in Excel.
                If _activeSheet Is Nothing OrElse (TypeOf _activeSheet Is Worksheet AndAlso Not WorksheetList.Contains(CType(_activeSheet, Worksheet))) Then
                    _activeSheet = WorksheetList.FirstOrDefault
                End If
                Return _activeSheet
            End Get
        End Property

        Friend Sub SetActiveSheet(sheet As Object)
            _activeSheet = sheet
            ActiveChartValue = TryCast(sheet, Chart)
        End Sub

        Public ReadOnly Property ActiveChart As Chart
            Get
                Return ActiveChartValue
            End Get
        End Property

        Public Sub Activate()
            _app.SetActive(Me)
        End Sub

        Public Sub Save()
            SaveAs(If(Path = "", IO.Path.Combine(Environment.CurrentDirectory, Name & ".xlsx"), _fullName))
        End Sub

        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing,
                          Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing, Optional CreateBackup As Object = Nothing,
                          Optional AccessMode As Object = Nothing, Optional ConflictResolution As Object = Nothing, Optional AddToMru As Object = Nothing,
                          Optional TextCodepage As Object = Nothing, Optional TextVisualLayout As Object = Nothing, Optional Local As Object = Nothing)
            ' Only Filename is used. FileFormat, Password, ConflictResolution and the other
            ' arguments are ignored, whereas Excel honours them.
            Dim target As String = If(IsOmitted(Filename), _fullName, CStr(Filename))
            target = IO.Path.GetFullPath(target)
            XL.SaveAs(target)
            _fullName = target
            Saved = True
        End Sub

        Public Sub SaveCopyAs(Filename As Object)
            Using copy As New IO.MemoryStream
                XL.SaveAs(copy)
                IO.File.WriteAllBytes(IO.Path.GetFullPath(CStr(Filename)), copy.ToArray)
            End Using
        End Sub

        ''' <summary>SaveChanges True saves first (to Filename when given); the workbook then leaves Workbooks.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            ' With SaveChanges left out, the workbook closes unsaved and without a prompt. Excel
            ' asks the user when there are unsaved changes and DisplayAlerts is True.
            If Not IsOmitted(SaveChanges) AndAlso CBool(SaveChanges) Then
                If Not IsOmitted(Filename) Then SaveAs(Filename) Else Save()
            End If
            Closing?.Invoke()
            _app.Workbooks.List.Remove(Me)
            XL.Dispose()
        End Sub

        ''' <summary>Run as the workbook closes (a chart's data workbook hands its cells back).</summary>
        Friend Closing As Action
    End Class

    ''' <summary>Worksheets, Sheets or Charts of a workbook, read afresh on each use.</summary>
    Public Class Sheets
        Inherits Microsoft.Office.Core.StandInCollection(Of Object)

        Private ReadOnly _wb As Workbook
        Private ReadOnly _items As Func(Of List(Of Object))

        Friend Sub New(wb As Workbook, items As Func(Of List(Of Object)))
            _wb = wb
            _items = items
        End Sub

        Friend Overrides Function All() As IList(Of Object)
            Return _items()
        End Function

        Public ReadOnly Property Application As Application
            Get
                Return _wb.Application
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return _wb
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return ExcelError.Pick(_items(), Index, Function(o) CStr(CallByName(o, "Name", CallType.Get)))
            End Get
        End Property

        ''' <summary>Adds a worksheet named SheetN after the last one.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            ' Before, After, Count and Type are ignored, so one worksheet is always added at the
            ' end and made active. Excel adds Count sheets of Type and, with no Before or After,
            ' puts them before the active sheet.
            Dim n As Integer = _wb.XL.Worksheets.Count + 1
            While _wb.XL.Worksheets.Any(Function(s) String.Equals(s.Name, "Sheet" & n, StringComparison.OrdinalIgnoreCase))
                n += 1
            End While
            Dim ws As Worksheet = _wb.Wrap(_wb.XL.Worksheets.Add("Sheet" & n))
            _wb.SetActiveSheet(ws)
            Return ws
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly XL As IXLWorksheet
        Private ReadOnly _wb As Workbook
        Friend ReadOnly ShapeList As New List(Of Shape)

        Friend Sub New(wb As Workbook, ws As IXLWorksheet)
            _wb = wb
            XL = ws
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return _wb.Application
            End Get
        End Property

        Public ReadOnly Property Parent As Workbook
            Get
                Return _wb
            End Get
        End Property

        Public Property Name As String
            Get
                Return XL.Name
            End Get
            Set(value As String)
                XL.Name = value
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return _wb.WorksheetList.IndexOf(Me) + 1
            End Get
        End Property

        Public Property Visible As Object
            Get
                ' Reading gives True or False, not Excel's xlSheetVisible, xlSheetHidden or
                ' xlSheetVeryHidden values, and a very hidden sheet reads as False.
                Return XL.Visibility = XLWorksheetVisibility.Visible
            End Get
            Set(value As Object)
                ' Any non-zero value shows the sheet, so xlSheetVeryHidden (2) makes it visible
                ' here, where Excel makes it very hidden. xlSheetHidden (0) hides it as in Excel.
                XL.Visibility = If(CBool(value), XLWorksheetVisibility.Visible, XLWorksheetVisibility.Hidden)
            End Set
        End Property

        ''' <summary>
        ''' Only stored: Calculate on this sheet or on the Application recalculates regardless.
        ''' Excel leaves a sheet with EnableCalculation False uncalculated.
        ''' </summary>
        Public Property EnableCalculation As Boolean = True

        ''' <summary>
        ''' An A1 address ("A1", "$A$1:B2", "A:A", "1:3", "A1,C3"), a defined name, or two corner
        ''' cells (ranges or addresses).
        ''' </summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a As Range = ToRange(Cell1)
                If IsOmitted(Cell2) Then Return a
                Dim z As Range = ToRange(Cell2)
                Dim all = a.Blocks.Concat(z.Blocks)
                Return New Range(Me, all.Min(Function(b) b.Top), all.Min(Function(b) b.Left), all.Max(Function(b) b.Bottom), all.Max(Function(b) b.Right))
            End Get
        End Property

        Private Function ToRange(cell As Object) As Range
            If TypeOf cell Is Range Then Return New Range(Me, CType(cell, Range).Blocks)
            Dim s As String = CStr(cell)
            Dim blocks As CellBlock() = ParseA1(s)
            If blocks IsNot Nothing Then Return New Range(Me, blocks)
            For Each n As Name In _wb.Names
                If String.Equals(n.ShortName, s, StringComparison.OrdinalIgnoreCase) Then
                    Dim r As Range = n.TryRefersToRange
                    If r IsNot Nothing AndAlso r.Sheet Is Me Then Return r
                End If
            Next
            Throw ExcelError.Create("Method 'Range' of object '_Worksheet' failed")
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxColumn)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return Cells.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return Cells.Columns
            End Get
        End Property

        ''' <summary>The block from A1 to the last used cell; A1 on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim used As IXLRange = XL.RangeUsed()
                If used Is Nothing Then Return New Range(Me, 1, 1, 1, 1)
                Dim a = used.RangeAddress
                Return New Range(Me, a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber)
            End Get
        End Property

        Public ReadOnly Property ListObjects As ListObjects
            Get
                Return New ListObjects(Me)
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return New Names(_wb, Me)
            End Get
        End Property

        ''' <summary>Without an index the collection, else one pivot table.</summary>
        Public Function PivotTables(Optional Index As Object = Nothing) As Object
            Dim pts As New PivotTables(Me)
            If IsOmitted(Index) Then Return pts
            Return pts.Item(Index)
        End Function

        ''' <summary>There is no clipboard here: nothing is pasted.</summary>
        Public Sub Paste(Optional Destination As Object = Nothing, Optional Link As Object = Nothing)
        End Sub

        Public ReadOnly Property ProtectContents As Boolean
            Get
                Return XL.IsProtected
            End Get
        End Property

        Public ReadOnly Property Protection As Protection
            Get
                Return New Protection(XL)
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Me)
            End Get
        End Property

        Public Sub Activate()
            _wb.Activate()
            _wb.SetActiveSheet(Me)
        End Sub

        Public Sub [Select](Optional Replace As Object = Nothing)
            Activate()
        End Sub

        Public Sub Calculate()
            ' Recalculates the whole workbook, not only this sheet as Excel's Worksheet.Calculate
            ' does.
            _wb.XL.RecalculateAllFormulas()
        End Sub

        Public Sub Delete()
            ' The sheet goes without a prompt. Excel asks first when DisplayAlerts is True.
            XL.Delete()
        End Sub

    End Class

    ''' <summary>The workbook's defined names, or those of one sheet.</summary>
    Public Class Names
        Inherits Microsoft.Office.Core.StandInCollection(Of Name)

        Private ReadOnly _wb As Workbook
        Private ReadOnly _sheet As Worksheet

        Friend Sub New(wb As Workbook, Optional sheet As Worksheet = Nothing)
            _wb = wb
            _sheet = sheet
        End Sub

        ''' <summary>Workbook-level names first, then each sheet's own names as "Sheet!Name".</summary>
        Friend Overrides Function All() As IList(Of Name)
            Dim result As New List(Of Name)
            If _sheet Is Nothing Then
                result.AddRange(_wb.XL.DefinedNames.Select(Function(d) New Name(_wb, d, Nothing)))
                For Each ws As Worksheet In _wb.WorksheetList
                    result.AddRange(ws.XL.DefinedNames.Select(Function(d) New Name(_wb, d, ws)))
                Next
            Else
                result.AddRange(_sheet.XL.DefinedNames.Select(Function(d) New Name(_wb, d, _sheet)))
            End If
            Return result
        End Function

        Public ReadOnly Property Parent As Object
            Get
                Return If(_sheet, CObj(_wb))
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object, Optional IndexLocal As Object = Nothing, Optional RefersTo As Object = Nothing) As Name
            Get
                Dim key As Object = If(IsOmitted(Index), IndexLocal, Index)
                If key Is Nothing AndAlso RefersTo IsNot Nothing Then
                    Dim n As Name = All().FirstOrDefault(Function(x) String.Equals(CStr(x.RefersTo), CStr(RefersTo), StringComparison.OrdinalIgnoreCase))
                    If n Is Nothing Then Throw ExcelError.BadIndex()
                    Return n
                End If
                Return ExcelError.Pick(All(), key, Function(x) x.Name)
            End Get
        End Property

        ''' <summary>Defines a name; RefersTo is a formula such as "=Sheet1!$A$1".</summary>
        Public Function Add(Optional Name As Object = Nothing, Optional RefersTo As Object = Nothing, Optional Visible As Object = Nothing,
                            Optional MacroType As Object = Nothing, Optional ShortcutKey As Object = Nothing, Optional Category As Object = Nothing,
                            Optional NameLocal As Object = Nothing, Optional RefersToLocal As Object = Nothing, Optional CategoryLocal As Object = Nothing,
                            Optional RefersToR1C1 As Object = Nothing, Optional RefersToR1C1Local As Object = Nothing) As Name
            ' Only Name, RefersTo and Visible are read. A name given only by NameLocal,
            ' RefersToLocal or RefersToR1C1, which Excel accepts, reaches ClosedXML with an empty
            ' name or formula here. MacroType, ShortcutKey and Category are ignored.
            Dim formula As String = CStr(RefersTo)
            If formula.StartsWith("=") Then formula = formula.Substring(1)
            formula = formula.Replace("[" & _wb.Name & "]", "")
            Dim names As IXLDefinedNames = If(_sheet Is Nothing, _wb.XL.DefinedNames, _sheet.XL.DefinedNames)
            Dim d As IXLDefinedName = names.Add(CStr(Name), formula)
            If Not IsOmitted(Visible) Then d.Visible = CBool(Visible)
            Return New Name(_wb, d, _sheet)
        End Function
    End Class

    Public Class Name
        Private ReadOnly _wb As Workbook
        Private ReadOnly _d As IXLDefinedName
        Private ReadOnly _scope As Worksheet

        Friend Sub New(wb As Workbook, d As IXLDefinedName, scope As Worksheet)
            _wb = wb
            _d = d
            _scope = scope
        End Sub

        Friend ReadOnly Property ShortName As String
            Get
                Return _d.Name
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return If(_scope, CObj(_wb))
            End Get
        End Property

        ''' <summary>"Total", or "Sheet1!Total" for a name of one sheet.</summary>
        Public ReadOnly Property Name As String
            Get
                Return If(_scope Is Nothing, _d.Name, QuoteSheetName(_scope.Name) & "!" & _d.Name)
            End Get
        End Property

        Public ReadOnly Property RefersTo As Object
            Get
                Return "=" & _d.RefersTo
            End Get
        End Property

        Public ReadOnly Property Value As String
            Get
                Return CStr(RefersTo)
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Return _d.Visible
            End Get
            Set(value As Boolean)
                _d.Visible = value
            End Set
        End Property

        ''' <summary>The cells the name refers to; a name of a constant or formula has none.</summary>
        Public ReadOnly Property RefersToRange As Range
            Get
                Dim r As Range = TryRefersToRange()
                If r Is Nothing Then Throw ExcelError.Create("Application-defined or object-defined error")
                Return r
            End Get
        End Property

        Friend Function TryRefersToRange() As Range
            Dim ranges As IXLRanges
            Try
                ranges = _d.Ranges
            Catch ex As Exception
                Return Nothing
            End Try
            If ranges Is Nothing OrElse Not ranges.Any Then Return Nothing
            Dim first As IXLRange = ranges.First
            Dim ws As Worksheet = _wb.Wrap(first.Worksheet)
            Dim blocks = ranges.Where(Function(r) r.Worksheet Is first.Worksheet).Select(Function(r) New CellBlock(r.RangeAddress.FirstAddress.RowNumber, r.RangeAddress.FirstAddress.ColumnNumber, r.RangeAddress.LastAddress.RowNumber, r.RangeAddress.LastAddress.ColumnNumber)).ToArray
            Return New Range(ws, blocks)
        End Function

        Public Sub Delete()
            _d.Delete()
        End Sub
    End Class

    Public Class Windows
        Inherits Microsoft.Office.Core.StandInCollection(Of Window)

        Private ReadOnly _parent As Object

        Friend Sub New(list As List(Of Window), parent As Object)
            MyBase.New(list)
            _parent = parent
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return _parent
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Window
            Get
                Return ExcelError.Pick(List, Index, Function(w) w.Caption)
            End Get
        End Property
    End Class

    ''' <summary>A workbook's window: no screen here, only its state.</summary>
    Public Class Window
        Private ReadOnly _wb As Workbook
        Private _selection As Object

        Friend Sub New(wb As Workbook)
            _wb = wb
            Hwnd = ExcelError.NextHwnd()
        End Sub

        ''' <summary>A workbook has one window here, so closing it closes the workbook.</summary>
        Public Function Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing) As Boolean
            _wb.Close(SaveChanges, Filename, RouteWorkbook)
            Return True
        End Function

        Public ReadOnly Property Parent As Object
            Get
                Return _wb
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return _wb.Application
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return _wb.Name
            End Get
        End Property

        Public ReadOnly Property Hwnd As Integer
        Public Property Visible As Boolean = True
        Public Property WindowState As XlWindowState = XlWindowState.xlNormal
        Public Property ScrollRow As Integer = 1
        Public Property ScrollColumn As Integer = 1
        Public Property Zoom As Object = 100

        ''' <summary>The selected range; the active sheet's A1 until something is selected.</summary>
        Public Property Selection As Object
            Get
                If _selection Is Nothing AndAlso TypeOf _wb.ActiveSheet Is Worksheet Then Return CType(_wb.ActiveSheet, Worksheet).Range("A1")
                Return _selection
            End Get
            Friend Set(value As Object)
                _selection = value
            End Set
        End Property

        ''' <summary>30 rows by 15 columns at 100 % zoom, from the scroll position.</summary>
        Public ReadOnly Property VisibleRange As Range
            Get
                Dim ws As Worksheet = TryCast(_wb.ActiveSheet, Worksheet)
                If ws Is Nothing Then Return Nothing
                Dim z As Double = Math.Max(10, CDbl(Zoom)) / 100
                Return New Range(ws, ScrollRow, ScrollColumn, ScrollRow + CInt(30 / z) - 1, ScrollColumn + CInt(15 / z) - 1)
            End Get
        End Property

        ''' <summary>
        ''' Does nothing here, so ScrollRow, ScrollColumn and VisibleRange stay as they were. Excel
        ''' scrolls the window to bring the rectangle into view.
        ''' </summary>
        Public Sub ScrollIntoView(Left As Integer, Top As Integer, Width As Integer, Height As Integer, Optional Start As Object = Nothing)
        End Sub

        Public Sub Activate()
            _wb.Activate()
        End Sub
    End Class

#Region "Tables"
    Public Class ListObjects
        Inherits Microsoft.Office.Core.StandInCollection(Of ListObject)

        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        Friend Overrides Function All() As IList(Of ListObject)
            Return _ws.XL.Tables.Select(Function(t) New ListObject(_ws, t)).ToList
        End Function

        Public ReadOnly Property Parent As Object
            Get
                Return _ws
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As ListObject
            Get
                Return ExcelError.Pick(All(), Index, Function(l) l.Name)
            End Get
        End Property
    End Class

    Public Class ListObject
        Friend ReadOnly XL As IXLTable
        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet, t As IXLTable)
            _ws = ws
            XL = t
        End Sub

        Friend Function Block(r As IXLRangeBase) As Range
            Dim a = r.RangeAddress
            Return New Range(_ws, a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber)
        End Function

        Public ReadOnly Property Application As Application
            Get
                Return _ws.Application
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return _ws
            End Get
        End Property

        Public Property Name As String
            Get
                Return XL.Name
            End Get
            Set(value As String)
                XL.Name = value
            End Set
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return Block(XL)
            End Get
        End Property

        Public ReadOnly Property ShowHeaders As Boolean
            Get
                Return XL.ShowHeaderRow
            End Get
        End Property

        Public ReadOnly Property HeaderRowRange As Range
            Get
                Return If(XL.ShowHeaderRow, Block(XL.HeadersRow()), Nothing)
            End Get
        End Property

        Public ReadOnly Property DataBodyRange As Range
            Get
                Return Block(XL.DataRange)
            End Get
        End Property

        ''' <summary>ClosedXML tables always keep a data row, so there is no separate insert row.</summary>
        Public ReadOnly Property InsertRowRange As Range
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property ListColumns As ListColumns
            Get
                Return New ListColumns(Me)
            End Get
        End Property

        Public ReadOnly Property ListRows As ListRows
            Get
                Return New ListRows(Me)
            End Get
        End Property

        ''' <summary>A TableStyle, or "" for a table without a style; set it by name or to Nothing.</summary>
        Public Property TableStyle As Object
            Get
                If XL.Theme Is Nothing OrElse XL.Theme Is XLTableTheme.None Then Return ""
                Return New TableStyle(XL.Theme.Name)
            End Get
            Set(value As Object)
                If value Is Nothing OrElse CStr(If(TryCast(value, TableStyle)?.Name, value)) = "" Then
                    XL.Theme = XLTableTheme.None
                Else
                    XL.Theme = XLTableTheme.FromName(CStr(If(TryCast(value, TableStyle)?.Name, value)))
                End If
            End Set
        End Property
    End Class

    Public Class TableStyle
        Public ReadOnly Property Name As String

        Friend Sub New(n As String)
            Name = n
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class ListColumns
        Inherits Microsoft.Office.Core.StandInCollection(Of ListColumn)

        Private ReadOnly _lo As ListObject

        Friend Sub New(lo As ListObject)
            _lo = lo
        End Sub

        Friend Overrides Function All() As IList(Of ListColumn)
            Return _lo.XL.Fields.OrderBy(Function(f) f.Index).Select(Function(f) New ListColumn(_lo, f)).ToList
        End Function

        Public ReadOnly Property Parent As Object
            Get
                Return _lo
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As ListColumn
            Get
                Return ExcelError.Pick(All(), Index, Function(c) c.Name)
            End Get
        End Property
    End Class

    Public Class ListColumn
        Private ReadOnly _lo As ListObject
        Private ReadOnly _f As IXLTableField

        Friend Sub New(lo As ListObject, f As IXLTableField)
            _lo = lo
            _f = f
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return _lo
            End Get
        End Property

        Public Property Name As String
            Get
                Return _f.Name
            End Get
            Set(value As String)
                _f.Name = value
            End Set
        End Property

        ''' <summary>1-based position in the table.</summary>
        Public ReadOnly Property Index As Integer
            Get
                Return _f.Index + 1
            End Get
        End Property

        ''' <summary>The whole column of the table, header and totals included.</summary>
        Public ReadOnly Property Range As Range
            Get
                Return _lo.Block(_f.Column)
            End Get
        End Property

        Public ReadOnly Property DataBodyRange As Range
            Get
                Dim d As Range = _lo.DataBodyRange
                Dim c As Integer = d.Column + _f.Index
                Return New Range(d.Worksheet, d.Row, c, d.Row + d.Rows.Count - 1, c)
            End Get
        End Property
    End Class

    Public Class ListRows
        Implements IEnumerable

        Private ReadOnly _lo As ListObject

        Friend Sub New(lo As ListObject)
            _lo = lo
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                ' Excel gives 0 for a table with no data rows and Nothing for its DataBodyRange.
                ' Here Count is however many rows ClosedXML's data range holds.
                Return _lo.DataBodyRange.Rows.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As ListRow
            Get
                If Index < 1 OrElse Index > Count Then Throw ExcelError.BadIndex()
                Return New ListRow(_lo, Index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(1, Count).Select(Function(i) Item(i)).GetEnumerator
        End Function
    End Class

    Public Class ListRow
        Private ReadOnly _lo As ListObject

        Friend Sub New(lo As ListObject, i As Integer)
            _lo = lo
            Index = i
        End Sub

        Public ReadOnly Property Index As Integer

        Public ReadOnly Property Range As Range
            Get
                Return _lo.DataBodyRange.Rows(Index)
            End Get
        End Property
    End Class
#End Region

#Region "Pivot tables"
    Public Class PivotTables
        Inherits Microsoft.Office.Core.StandInCollection(Of PivotTable)

        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        Friend Overrides Function All() As IList(Of PivotTable)
            Return _ws.XL.PivotTables.Select(Function(p) New PivotTable(_ws, p)).ToList
        End Function

        Public ReadOnly Property Parent As Object
            Get
                Return _ws
            End Get
        End Property

        Public Function Item(Index As Object) As PivotTable
            Return ExcelError.Pick(All(), Index, Function(p) p.Name)
        End Function
    End Class

    Public Class PivotTable
        Private ReadOnly _ws As Worksheet
        Friend ReadOnly XL As IXLPivotTable

        Friend Sub New(ws As Worksheet, p As IXLPivotTable)
            _ws = ws
            XL = p
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return _ws
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return XL.Name
            End Get
        End Property

        Public Function RowFields(Optional Index As Object = Nothing) As Object
            Return Fields(XL.RowLabels.Select(Function(f) f.SourceName), Index)
        End Function

        Public ReadOnly Property PivotCache As New PivotCache

        ''' <summary>The page filter of each field, by field name, kept while the workbook is open.</summary>
        Friend ReadOnly Property PageFilters As Dictionary(Of String, Object)
            Get
                Return PageFilterStore.GetValue(XL, Function(k) New Dictionary(Of String, Object))
            End Get
        End Property

        Private Shared ReadOnly PageFilterStore As New System.Runtime.CompilerServices.ConditionalWeakTable(Of IXLPivotTable, Dictionary(Of String, Object))

        Public Function ColumnFields(Optional Index As Object = Nothing) As Object
            Return Fields(XL.ColumnLabels.Select(Function(f) f.SourceName), Index)
        End Function

        ''' <summary>Every field of the pivot table's source.</summary>
        Public Function PivotFields(Optional Index As Object = Nothing) As Object
            Return Fields(XL.PivotCache.FieldNames, Index)
        End Function

        Private Function Fields(names As IEnumerable(Of String), index As Object) As Object
            Dim pf As New PivotFields(names.Select(Function(n) New PivotField(Me, n)).ToList)
            If IsOmitted(index) Then Return pf
            Return pf.Item(index)
        End Function
    End Class

    Public Class PivotFields
        Inherits Microsoft.Office.Core.StandInCollection(Of PivotField)

        Friend Sub New(list As List(Of PivotField))
            MyBase.New(list)
        End Sub

        Public Function Item(Index As Object) As PivotField
            Return ExcelError.Pick(List, Index, Function(f) f.Name)
        End Function
    End Class

    Public Class PivotField
        Private ReadOnly _pt As PivotTable

        Friend Sub New(pt As PivotTable, n As String)
            _pt = pt
            Name = n
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property Parent As Object
            Get
                Return _pt
            End Get
        End Property

        Public ReadOnly Property SourceName As String
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property SourceCaption As String
            Get
                Return Name
            End Get
        End Property

        Public Property EnableMultiplePageItems As Boolean

        ''' <summary>The page filter's item; "(All)" when the field is not filtered.</summary>
        Public Property CurrentPage As Object
            Get
                Dim v As Object = Nothing
                Return If(_pt.PageFilters.TryGetValue(Name, v), v, "(All)")
            End Get
            Set(value As Object)
                ' Setting a page only records it under the field's name: the pivot's figures are
                ' not refiltered and nothing is written to the file. Any field takes a page here,
                ' whereas Excel refilters the table and allows CurrentPage only on page fields.
                _pt.PageFilters(Name) = value
            End Set
        End Property

        Public Property CurrentPageName As String
            Get
                Return CStr(CurrentPage)
            End Get
            Set(value As String)
                CurrentPage = value
            End Set
        End Property

        Public Sub ClearAllFilters()
            _pt.PageFilters.Remove(Name)
        End Sub

        ''' <summary>
        ''' ClosedXML does not hand out a pivot cache's records, so the stand-in's fields list
        ''' no items.
        ''' </summary>
        Public Function PivotItems(Optional Index As Object = Nothing) As Object
            Dim items As New PivotItems(New List(Of PivotItem))
            If IsOmitted(Index) Then Return items
            Return items.Item(Index)
        End Function
    End Class

    Public Class PivotItems
        Inherits Microsoft.Office.Core.StandInCollection(Of PivotItem)

        Friend Sub New(list As List(Of PivotItem))
            MyBase.New(list)
        End Sub

        Public Function Item(Index As Object) As Object
            Return ExcelError.Pick(List, Index, Function(p) p.Name)
        End Function
    End Class

    Public Class PivotItem
        Friend Sub New(v As String, isVisible As Boolean)
            Name = v
            Visible = isVisible
        End Sub

        Public ReadOnly Property Name As String
        Public Property Visible As Boolean

        Public ReadOnly Property Value As String
            Get
                Return Name
            End Get
        End Property
    End Class
#End Region

#Region "Charts and shapes (in memory)"
    Public Class AutoRecover
        Public Property Enabled As Boolean = True
    End Class

    Public Class Connections
        Public ReadOnly Property Count As Integer = 0
    End Class

    Public Class Protection
        Private ReadOnly _ws As IXLWorksheet

        Friend Sub New(ws As IXLWorksheet)
            _ws = ws
        End Sub

        Public ReadOnly Property AllowFormattingColumns As Boolean
            Get
                Return Not _ws.IsProtected OrElse _ws.Protection.AllowedElements.HasFlag(XLSheetProtectionElements.FormatColumns)
            End Get
        End Property
    End Class

    ''' <summary>ClosedXML reads no OLAP sources: every cache is a plain one.</summary>
    Public Class PivotCache
        Public ReadOnly Property OLAP As Boolean = False
    End Class

    ''' <summary>The chart interface of the object model, which Chart implements.</summary>
    Public Interface _Chart
        Function FullSeriesCollection(Optional Index As Object = Nothing) As Object
        Property HasAxis(Optional Index1 As Object = Nothing, Optional Index2 As Object = Nothing) As Object
        Function Axes(Optional Type As Object = Nothing, Optional AxisGroup As Object = Nothing) As Object
    End Interface

    Public Class Chart
        Implements _Chart
        Private ReadOnly _axes As New Dictionary(Of String, Boolean)
        Private ReadOnly _axisObjects As New Dictionary(Of String, Axis)

        ''' <summary>parent is the workbook for a chart sheet, else the ChartObject.</summary>
        Friend Sub New(parent As Object, n As String)
            Me.Parent = parent
            Name = n
            SeriesList = New SeriesCollection(Me)
        End Sub

        Public ReadOnly Property Parent As Object
        Public Property Name As String
        Public Property PlotBy As XlRowCol = XlRowCol.xlColumns
        Public Property ChartType As Integer
        Public Property HasTitle As Boolean
        Friend ReadOnly SeriesList As SeriesCollection

        ''' <summary>Primary axes exist and secondary ones do not, until set.</summary>
        Public Property HasAxis(Optional Index1 As Object = Nothing, Optional Index2 As Object = Nothing) As Object Implements _Chart.HasAxis
            Get
                Dim key As String = CInt(If(Index1, XlAxisType.xlValue)) & "/" & CInt(If(Index2, XlAxisGroup.xlPrimary))
                Dim v As Boolean
                If _axes.TryGetValue(key, v) Then Return v
                Return CInt(If(Index2, XlAxisGroup.xlPrimary)) = XlAxisGroup.xlPrimary
            End Get
            Set(value As Object)
                _axes(CInt(If(Index1, XlAxisType.xlValue)) & "/" & CInt(If(Index2, XlAxisGroup.xlPrimary))) = CBool(value)
            End Set
        End Property

        Public Function SeriesCollection(Optional Index As Object = Nothing) As Object
            If IsOmitted(Index) Then Return SeriesList
            Return SeriesList.Item(Index)
        End Function

        Public Function FullSeriesCollection(Optional Index As Object = Nothing) As Object Implements _Chart.FullSeriesCollection
            Return SeriesCollection(Index)
        End Function

        Public Function Axes(Optional Type As Object = Nothing, Optional AxisGroup As Object = Nothing) As Object Implements _Chart.Axes
            ' Without a type: the category and value axes of the group, as a list.
            If IsOmitted(Type) Then Return {XlAxisType.xlCategory, XlAxisType.xlValue}.Select(Function(t) Axes(t, AxisGroup)).ToList
            Dim key As String = CInt(If(Type, XlAxisType.xlValue)) & "/" & CInt(If(AxisGroup, XlAxisGroup.xlPrimary))
            If Not _axisObjects.ContainsKey(key) Then _axisObjects(key) = New Axis With {.Type = CType(If(Type, XlAxisType.xlValue), XlAxisType)}
            Return _axisObjects(key)
        End Function

        ''' <summary>One group per axis group its series use; categories from the group's first series.</summary>
        Public Function ChartGroups(Optional Index As Object = Nothing) As Object
            Dim groups As New ChartGroups
            ' Series are grouped by axis group alone, so series of different chart types on one
            ' axis share a group here. Excel gives each chart type on an axis group its own group.
            For Each g In SeriesList.Cast(Of Series).GroupBy(Function(x) x.AxisGroup)
                Dim group As New ChartGroup With {.AxisGroup = g.Key}
                Dim names = TryCast(g.First.XValues, Array)
                If names IsNot Nothing Then group.Categories.AddRange(names.Cast(Of Object).Select(Function(n) New ChartCategory With {.Name = CStr(n)}))
                groups.List.Add(group)
            Next
            If IsOmitted(Index) Then Return groups
            Return groups.Item(Index)
        End Function

        Public ReadOnly Property ChartTitle As New ChartTitle
        Public ReadOnly Property ChartArea As New ChartArea With {.Width = 360, .Height = 216}
        Public ReadOnly Property PlotArea As New ChartArea With {.Left = 10, .Top = 10, .Width = 340, .Height = 196}
        Public ReadOnly Property HasPivotFields As Boolean = False

        ''' <summary>Writes the chart's type as a template file; no renderer reads it here.</summary>
        Public Sub SaveChartTemplate(Filename As String)
            IO.File.WriteAllText(Filename, "ChartType=" & ChartType)
        End Sub

        Public Sub Activate()
            Dim co As ChartObject = TryCast(Parent, ChartObject)
            Dim wb As Workbook = If(co Is Nothing, CType(Parent, Workbook), co.Parent.Parent)
            wb.Activate()
            If co Is Nothing Then wb.SetActiveSheet(Me) Else wb.ActiveChartValue = Me
        End Sub
    End Class

    Public Class SeriesCollection
        Inherits Microsoft.Office.Core.StandInCollection(Of Series)

        Private ReadOnly _chart As Chart

        Friend Sub New(c As Chart)
            MyBase.New(loopOverCopy:=True)
            _chart = c
        End Sub

        Public Function Item(Index As Object) As Series
            Return ExcelError.Pick(List, Index, Function(s) s.Name)
        End Function

        Public Function NewSeries() As Series
            Dim s As New Series(_chart, "Series" & (List.Count + 1))
            List.Add(s)
            Return s
        End Function

        Friend Sub Remove(s As Series)
            List.Remove(s)
        End Sub
    End Class

    Public Class Series
        Friend Sub New(c As Chart, n As String)
            Parent = c
            Name = n
        End Sub

        Public ReadOnly Property Parent As Chart
        Public Property Name As String
        ''' <summary>"=SERIES(name,categories,values,order)", as Excel writes it.</summary>
        Public Property Formula As String = "=SERIES(,,,1)"
        Public Property AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary
        ''' <summary>
        ''' Values, XValues and Formula are kept apart here: setting one leaves the others
        ''' unchanged. Excel rewrites Formula when Values or XValues change, and the reverse.
        ''' </summary>
        Public Property Values As Object
        Public Property XValues As Object
        Public Property ChartType As Integer
        Public Property IsFiltered As Boolean
        Private ReadOnly _points As New List(Of Point)

        ''' <summary>One point per value.</summary>
        Public Function Points(Optional Index As Object = Nothing) As Object
            ' Values given as a range or an address, which Excel accepts, are not arrays and give
            ' no points here.
            Dim n As Integer = If(TypeOf Values Is Array, CType(Values, Array).Length, 0)
            While _points.Count < n : _points.Add(New Point) : End While
            Dim pts As New Points(_points.Take(n).ToList)
            If IsOmitted(Index) Then Return pts
            Return pts.Item(Index)
        End Function

        Public Sub Delete()
            Parent.SeriesList.Remove(Me)
        End Sub
    End Class

    Public Class Points
        Inherits Microsoft.Office.Core.StandInCollection(Of Point)

        Friend Sub New(list As List(Of Point))
            MyBase.New(list)
        End Sub

        Public Function Item(Index As Object) As Point
            ' An index out of range throws ArgumentOutOfRangeException from the list here, not
            ' Excel's COM error. ChartGroups and CategoryCollection below do the same.
            Return List(CInt(Index) - 1)
        End Function
    End Class

    Public Class Point
        Public Property HasDataLabel As Boolean
        Public ReadOnly Property DataLabel As New DataLabel
    End Class

    Public Class DataLabel
        Public Property Caption As String = ""
    End Class

    Public Class ChartTitle
        Public Property Text As String = ""
        Public ReadOnly Property Font As New Font

        Public ReadOnly Property Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As ChartCharacters
            Get
                Return New ChartCharacters(Font)
            End Get
        End Property
    End Class

    ''' <summary>Characters of a chart text; the stand-in keeps one font for the whole text.</summary>
    Public Class ChartCharacters
        Friend Sub New(f As Font)
            Font = f
        End Sub

        Public ReadOnly Property Font As Font
    End Class

    Public Class ChartArea
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
    End Class

    Public Class Axis
        Public Property HasTitle As Boolean
        Public ReadOnly Property AxisTitle As New AxisTitle
        Public Property Type As XlAxisType

        ''' <summary>Only value axes have a scale type; a category axis throws, as in Excel.</summary>
        Public ReadOnly Property ScaleType As Integer
            Get
                ' ScaleType is read-only and always linear here. In Excel it can be set, for
                ' instance to xlScaleLogarithmic.
                If Type = XlAxisType.xlCategory Then Throw ExcelError.Create("Unable to get the ScaleType property of the Axis class")
                Return -4132 ' xlScaleLinear
            End Get
        End Property
    End Class

    Public Class ChartGroup
        Public Property AxisGroup As XlAxisGroup
        Friend ReadOnly Categories As New List(Of ChartCategory)

        Public Function FullCategoryCollection(Optional Index As Object = Nothing) As Object
            Dim all As New CategoryCollection(Categories)
            If IsOmitted(Index) Then Return all
            Return all.Item(Index)
        End Function
    End Class

    Public Class ChartGroups
        Inherits Microsoft.Office.Core.StandInCollection(Of ChartGroup)

        Public Function Item(Index As Object) As ChartGroup
            Return List(CInt(Index) - 1)
        End Function
    End Class

    Public Class ChartCategory
        Public Property Name As String
    End Class

    Public Class CategoryCollection
        Inherits Microsoft.Office.Core.StandInCollection(Of ChartCategory)

        Friend Sub New(list As List(Of ChartCategory))
            MyBase.New(list)
        End Sub

        Public Function Item(Index As Object) As ChartCategory
            Return List(CInt(Index) - 1)
        End Function
    End Class

    Public Class AxisTitle
        Public Property Caption As String = ""
    End Class

    Public Class ChartObject
        Private ReadOnly _shape As Shape

        Friend Sub New(shp As Shape)
            _shape = shp
            Chart = New Chart(Me, shp.Name)
        End Sub

        Public ReadOnly Property Chart As Chart

        Public ReadOnly Property Parent As Worksheet
            Get
                Return _shape.Sheet
            End Get
        End Property

        Public Property Name As String
            Get
                Return _shape.Name
            End Get
            Set(value As String)
                _shape.Name = value
            End Set
        End Property

        Public Property Left As Double
            Get
                Return _shape.Left
            End Get
            Set(value As Double)
                _shape.Left = CSng(value)
            End Set
        End Property

        Public Property Top As Double
            Get
                Return _shape.Top
            End Get
            Set(value As Double)
                _shape.Top = CSng(value)
            End Set
        End Property

        Public Property Width As Double
            Get
                Return _shape.Width
            End Get
            Set(value As Double)
                _shape.Width = CSng(value)
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _shape.Height
            End Get
            Set(value As Double)
                _shape.Height = CSng(value)
            End Set
        End Property

        Public Sub Activate()
            Chart.Activate()
        End Sub

        Public Sub Delete()
            _shape.Delete()
        End Sub
    End Class

    Public Class Shapes
        Inherits Microsoft.Office.Core.StandInCollection(Of Shape)

        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet)
            MyBase.New(ws.ShapeList, loopOverCopy:=True)
            _ws = ws
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return _ws
            End Get
        End Property

        Public Function Item(Index As Object) As Shape
            Return ExcelError.Pick(_ws.ShapeList, Index, Function(s) s.Name)
        End Function

        Public Function AddShape(Type As Microsoft.Office.Core.MsoAutoShapeType, Left As Single, Top As Single, Width As Single, Height As Single) As Shape
            Dim shp As New Shape(_ws) With {.AutoShapeType = Type, .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            ' Every shape is named "Rectangle" plus the list's count, whatever Type is, so names
            ' can repeat after a delete. Excel names a shape after its type.
            shp.Name = "Rectangle " & (_ws.ShapeList.Count + 1)
            _ws.ShapeList.Add(shp)
            Return shp
        End Function
    End Class

    Public Class Shape
        Friend ReadOnly Sheet As Worksheet
        Friend ChartObjectValue As ChartObject

        Friend Sub New(ws As Worksheet)
            Sheet = ws
            TextFrame2 = New TextFrame2(Me)
            Text.Geometry = Function() {Left, Top, Width, If(TextFrame2.WordWrap = Microsoft.Office.Core.MsoTriState.msoFalse, 0, 1)}
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return Sheet
            End Get
        End Property

        Friend ReadOnly Text As New Microsoft.Office.Core.TextStore
        Public ReadOnly Property TextFrame2 As TextFrame2
        Public Property Rotation As Single
        Public Property LockAspectRatio As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoFalse

        ''' <summary>Scales the width by factor, keeping the edge or middle that scale names.</summary>
        Public Sub ScaleWidth(Factor As Single, RelativeToOriginalSize As Microsoft.Office.Core.MsoTriState, Optional Scale As Object = Nothing)
            Dim w As Single = Width * Factor
            Select Case CInt(If(Scale, 0))
                Case Microsoft.Office.Core.MsoScaleFrom.msoScaleFromMiddle : Left -= (w - Width) / 2
                Case Microsoft.Office.Core.MsoScaleFrom.msoScaleFromBottomRight : Left -= w - Width
            End Select
            If LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue Then Height *= Factor
            Width = w
        End Sub

        Public Sub ScaleHeight(Factor As Single, RelativeToOriginalSize As Microsoft.Office.Core.MsoTriState, Optional Scale As Object = Nothing)
            Dim h As Single = Height * Factor
            Select Case CInt(If(Scale, 0))
                Case Microsoft.Office.Core.MsoScaleFrom.msoScaleFromMiddle : Top -= (h - Height) / 2
                Case Microsoft.Office.Core.MsoScaleFrom.msoScaleFromBottomRight : Top -= h - Height
            End Select
            If LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue Then Width *= Factor
            Height = h
        End Sub

        ''' <summary>There is no clipboard here: nothing is copied.</summary>
        Public Sub Copy()
        End Sub

        ''' <summary>
        ''' Like Copy, this puts nothing on a clipboard, where Excel places a picture of the shape.
        ''' </summary>
        Public Sub CopyPicture(Optional Appearance As Object = Nothing, Optional Format As Object = Nothing)
        End Sub
        Public Property Name As String
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single
        Public Property Height As Single
        Public Property AutoShapeType As Microsoft.Office.Core.MsoAutoShapeType
        Public Property OnAction As String = ""
        Public Property Visible As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue
        Public ReadOnly Property Fill As New FillFormat
        Public ReadOnly Property Line As New LineFormat
        Public ReadOnly Property Glow As New Microsoft.Office.Core.GlowFormat

        Public ReadOnly Property HasChart As Microsoft.Office.Core.MsoTriState
            Get
                Return If(ChartObjectValue Is Nothing, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            End Get
        End Property

        Public ReadOnly Property Chart As Chart
            Get
                Return ChartObjectValue?.Chart
            End Get
        End Property

        Public Sub Delete()
            Sheet.ShapeList.Remove(Me)
        End Sub
    End Class

    Public Class ColorFormat
        Public Property RGB As Integer
        Public Property TintAndShade As Single
        Public Property Brightness As Single
    End Class

    Public Class FillFormat
        Public Property Visible As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue
        Public Property Transparency As Single
        Public ReadOnly Property ForeColor As New ColorFormat
        Public ReadOnly Property BackColor As New ColorFormat
    End Class

    Public Class LineFormat
        Public Property Visible As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue
        Public Property Transparency As Single
        Public Property Weight As Single = 0.75
        Public ReadOnly Property ForeColor As New ColorFormat
        Public ReadOnly Property BackColor As New ColorFormat
    End Class

    ''' <summary>The text frame of a worksheet shape (Office text model).</summary>
    Public Class TextFrame2
        Private ReadOnly _shape As Shape

        Friend Sub New(shape As Shape)
            _shape = shape
        End Sub

        Public ReadOnly Property HasText As Microsoft.Office.Core.MsoTriState
            Get
                Return If(_shape.Text.Text.Length > 0, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property TextRange As Microsoft.Office.Core.TextRange2
            Get
                Return New Microsoft.Office.Core.TextRange2(_shape.Text, 0, _shape.Text.Text.Length, 1, -1)
            End Get
        End Property

        Public Property AutoSize As Microsoft.Office.Core.MsoAutoSize = Microsoft.Office.Core.MsoAutoSize.msoAutoSizeNone
        Public Property WordWrap As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue
        Public Property MarginLeft As Single = 7.2F
        Public Property MarginRight As Single = 7.2F
        Public Property MarginTop As Single = 3.6F
        Public Property MarginBottom As Single = 3.6F
    End Class
#End Region

End Namespace
