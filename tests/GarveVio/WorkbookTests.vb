Imports System.IO
Imports ClosedXML.Excel
Imports GarveVio
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' GarveVio's range helpers on a workbook the test writes with ClosedXML and opens through the
''' Excel stand-in, as the add-in opens a user's workbook.
''' </summary>
Public Class WorkbookTests
    Implements IDisposable

    ''' <summary>
    ''' A GUID gives each test instance its own folder, so tests never share a workbook file.
    ''' Dispose deletes the folder with everything in it.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "garvevio-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly app As New Excel.Application
    ''' <summary>
    ''' Opened once in the constructor from the file written with ClosedXML. Dispose closes it
    ''' without saving, so the edits tests make (B2 = 5, new values in 'My Sheet'!A2:A3) never reach
    ''' the file.
    ''' </summary>
    Private ReadOnly wb As Excel.Workbook

    Public Sub New()
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, "model.xlsx")
        Using book As New XLWorkbook()
            Dim data = book.Worksheets.Add("Data")
            data.Cell("B2").Value = 42
            data.Cell("B3").FormulaA1 = "B2*2"
            Dim other = book.Worksheets.Add("My Sheet")
            other.Cell("A1").Value = 3 : other.Cell("B1").Value = 1
            other.Cell("A2").Value = 2 : other.Cell("B2").Value = 5
            other.Cell("A3").Value = "text"
            ' The sheet name holds a space, so the reference to it must be quoted.
            book.DefinedNames.Add("Total", "'My Sheet'!$B$2")
            data.Cell("D1").Value = "Region" : data.Cell("E1").Value = "Amount" : data.Cell("F1").Value = "Units"
            data.Cell("D2").Value = "North" : data.Cell("E2").Value = 30 : data.Cell("F2").Value = 1
            data.Cell("D3").Value = "South" : data.Cell("E3").Value = 10 : data.Cell("F3").Value = 2
            ' Sales spans D1:F3: header row D1:F1 and two data rows.
            data.Range("D1:F3").CreateTable("Sales")
            book.SaveAs(file)
        End Using
        wb = WorkbookFunctions.GetWorkbookFromFile(app, file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        wb.Close(False)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub GetRangeFromString_ResolvesCellsNamesAndTableColumns()
        Assert.Equal(42.0, RangeFunctions.GetRangeFromString(wb, "Data!B2").Value2)
        Assert.Equal("$A$1:$B$3", RangeFunctions.GetRangeFromString(wb, "'My Sheet'!A1:B3").Address)
        Dim total As Excel.Range = RangeFunctions.GetRangeFromString(wb, "Total")
        Assert.Equal("My Sheet", total.Worksheet.Name)
        Assert.Equal("$B$2", total.Address)
        ' A column reference gives data rows only: Amount is column E, rows 2 to 3, without the
        ' header. A span of columns gives D to E over the same rows, and the bare table name takes
        ' in the header too.
        Assert.Equal("$E$2:$E$3", RangeFunctions.GetRangeFromString(wb, "Sales[Amount]").Address)
        Assert.Equal("$D$2:$E$3", RangeFunctions.GetRangeFromString(wb, "Sales[[Region]:[Amount]]").Address)
        Assert.Equal("$D$1:$F$3", RangeFunctions.GetRangeFromString(wb, "Sales").Address)
        ' An unknown sheet or table column gives Nothing rather than an exception.
        Assert.Null(RangeFunctions.GetRangeFromString(wb, "Nowhere!A1"))
        Assert.Null(RangeFunctions.GetRangeFromString(wb, "Sales[Missing]"))
    End Sub

    <Fact>
    Public Sub GetWorkbookFromRunningXls_FindsOnlyAnOpenWorkbookOfThatName()
        ' The workbook opened in the constructor is matched by its full path, so the same object
        ' comes back instead of a second copy.
        Assert.Same(wb, WorkbookFunctions.GetWorkbookFromRunningXls(app, Path.Combine(folder, "model.xlsx")))
        Assert.Null(WorkbookFunctions.GetWorkbookFromRunningXls(app, Path.Combine(folder, "other.xlsx")))
    End Sub

    <Fact>
    Public Sub WbHasPivotTables_OnlyWhenASheetHoldsOne()
        Assert.False(PivotTableFunctions.WbHasPivotTables(wb))
        Dim file As String = Path.Combine(folder, "pivot.xlsx")
        ' The pivot workbook is model.xlsx plus one Pivot sheet, so the pivot table is the only
        ' difference from wb.
        Using book As New XLWorkbook(Path.Combine(folder, "model.xlsx"))
            book.Worksheets.Add("Pivot").PivotTables.Add("ByRegion", book.Worksheet("Pivot").Cell("A1"), book.Table("Sales")).RowLabels.Add("Region")
            book.SaveAs(file)
        End Using
        Dim withPivot As Excel.Workbook = WorkbookFunctions.GetWorkbookFromFile(app, file)
        Assert.True(PivotTableFunctions.WbHasPivotTables(withPivot))
        withPivot.Close(False)
    End Sub

    <Fact>
    Public Sub GetListObjectPluses_ListsTablesWithAddress()
        Dim tables As List(Of ListObjectPlus) = ListObjectFunctions.GetListObjectPluses(wb, True)
        Dim sales As ListObjectPlus = Assert.Single(tables)
        Assert.Equal("Data", sales.WorksheetName)
        Assert.Equal("$D$1:$F$3", sales.Address)
        Assert.Equal({"Region", "Amount", "Units"}, sales.ListColumns.Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub RangeIsEmpty_LooksAtEveryCell()
        Assert.True(RangeFunctions.RangeIsEmpty(RangeFunctions.GetRangeFromString(wb, "Data!A1")))
        Assert.False(RangeFunctions.RangeIsEmpty(RangeFunctions.GetRangeFromString(wb, "Data!B2")))
        ' Column A of Data is blank, while A1:B2 takes in B2's 42, so one filled cell is enough to
        ' make a range not empty.
        Assert.True(RangeFunctions.RangeIsEmpty(RangeFunctions.GetRangeFromString(wb, "Data!A1:A5")))
        Assert.False(RangeFunctions.RangeIsEmpty(RangeFunctions.GetRangeFromString(wb, "Data!A1:B2")))
        Assert.True(RangeFunctions.RangeIsEmpty(Nothing))
    End Sub

    <Fact>
    Public Sub GetValueList_ReadsRowByRowAndRecalculates()
        ' Values come row by row across A1:B3: 3, 1, then 2, 5, then "text" and the blank B3 as
        ' Nothing. Numbers come back as Double.
        Assert.Equal(New Object() {3.0, 1.0, 2.0, 5.0, "text", Nothing}, RangeFunctions.GetValueList(wb, "'My Sheet'!A1:B3").ToArray)
        Dim model As Excel.Range = RangeFunctions.GetRangeFromString(wb, "Data!B2")
        model.Value = 5
        wb.Application.Calculate()
        ' B2 is now 5 and the workbook has been recalculated, so B3 = B2*2 reads 10.
        Assert.Equal(New Object() {10.0}, RangeFunctions.GetValueList(wb, "Data!B3").ToArray)
        Assert.Empty(RangeFunctions.GetValueList(wb, "Nowhere!A1"))
    End Sub

    <Fact>
    Public Sub GetOrderIndicesFromRange_GivesSortedPositions()
        ' Resize(3) grows A1:A2 to A1:A3. That range holds "text" until the next line sets it to
        ' 1, so the keys are 3, 2, 1.
        Dim keys As Excel.Range = RangeFunctions.GetRangeFromString(wb, "'My Sheet'!A1:A2").Resize(3)
        keys.Cells(3, 1).Value = 1
        ' The result lists positions in sorted order. Ascending, the key 1 at position 2 comes
        ' first, then 2 at position 1, then 3 at position 0. Descending reverses this to 0, 1, 2.
        Assert.Equal({2, 1, 0}, RangeFunctions.GetOrderIndicesFromRange(keys, Excel.XlSortOrder.xlAscending))
        Assert.Equal({0, 1, 2}, RangeFunctions.GetOrderIndicesFromRange(keys, Excel.XlSortOrder.xlDescending))
        keys.Cells(2, 1).Value = Nothing
        ' With the middle key blank, only 3 and 1 are sorted, giving positions 2 then 0. The last
        ' slot, left for the blank, holds -1.
        Assert.Equal({2, 0, -1}, RangeFunctions.GetOrderIndicesFromRange(keys, Excel.XlSortOrder.xlAscending))
    End Sub
End Class
