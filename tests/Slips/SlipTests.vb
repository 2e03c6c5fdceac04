Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The chart data of an Excel chart: its values are copied onto the chart's own sheet, where an
''' error cell arrives as its error code (as Range.Value hands errors out); SM_Shape turns each
''' code back into its error. The stand-in's chart data keeps values only once closed, so the sheet
''' is checked as SM_Shape leaves it.
''' </summary>
Public Class ChartDataErrorTests
    <Fact>
    Public Sub ErrorCodesBecomeTheirExcelErrorsAgain()
        Dim labels = {"#DIV/0!", "#N/A", "#NAME?", "#NULL!", "#NUM!", "#VALUE!", "#REF!"}
        Dim codes = {-2146826281, -2146826246, -2146826259, -2146826288, -2146826252, -2146826273, -2146826265}
        Dim sheet As Excel.Worksheet = (New Excel.Application).Workbooks.Add().Worksheets(1)
        For i As Integer = 0 To 6
            sheet.Cells(1, i + 1).Value2 = codes(i)
        Next
        Dim shape = (New PowerPoint.Application).Presentations.Add().Slides.Add(1, 12).Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, 0, 0, 100, 50)
        GetType(SlideFabLogic.SM_Shape).GetMethod("ReplaceErrCodesWithErr", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New SlideFabLogic.SM_Shape(shape, Nothing), {sheet.UsedRange, Nothing})
        Assert.Equal(labels, Enumerable.Range(1, 7).Select(Function(c) CStr(sheet.Cells(1, c).Text)))
    End Sub
End Class
