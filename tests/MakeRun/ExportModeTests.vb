Imports System.IO
Imports ClosedXML.Excel
Imports Microsoft.Office.Core
Imports SlideFabLogic
Imports SlideFabLogic.SM_Shape
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The export modes that need no clipboard, resizing, alignment and scaling, each through a
''' make run of the add-in's API on a template and workbook made for it. Unlicensed, a slide
''' fills its first two linked shapes, so each slide holds at most two.
''' </summary>
<Collection("Statistics")>
Public Class ExportModeTests
    Implements IDisposable

    ''' <summary>
    ''' Checks each export mode and the resize, alignment and scaling settings. Each test writes
    ''' cells into run.Data, makes a one-slide template from XML shapes built by
    ''' ExportModeRun.Linked, and then asserts on the made PowerPoint shapes. For charts it also
    ''' asserts on the result XML, read back through DataRows. A made shape is named after the
    ''' address given to Linked, and every lookup depends on that. xUnit builds a new instance for
    ''' each test, so every test gets its own ExportModeRun in this field. Sharing the Statistics
    ''' collection keeps these tests from running in parallel with the other classes in it.
    ''' </summary>
    Private ReadOnly run As New ExportModeRun

    ''' <summary>
    ''' xUnit calls this after each test, so each test's ExportModeRun is disposed before the next
    ''' instance builds its own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        run.Dispose()
    End Sub

    <Fact>
    Public Sub Text_TakesTheCellsTextWithItsCharacterFormatting()
        ' GetRichText makes A1 a rich-text cell with two runs: "Big" (bold, 20 pt, red) and "
        ' small" (italic, 10 pt, blue). The text shape must therefore carry formatting per
        ' character, not one font for the whole cell.
        Dim rich = run.Data.Cell("A1").GetRichText()
        rich.AddText("Big").SetBold(True).SetFontSize(20).SetFontColor(XLColor.FromArgb(255, 0, 0))
        rich.AddText(" small").SetItalic(True).SetFontSize(10).SetFontColor(XLColor.FromArgb(0, 0, 255))

        ' The position string is left, top, width, height. The result of Make is indexed from 1,
        ' so (1).Shapes(1) is the only shape on the first slide.
        Dim sh = run.Make(<slide><%= ExportModeRun.Linked(SM_ExportMode.Text, "A1", "10,10,400,100") %></slide>)(1).Shapes(1)

        Dim text = sh.TextFrame.TextRange
        Assert.Equal("Big small", text.Text)
        ' Characters(1, 3) covers "Big" and Characters(5, 5) covers "small", skipping the space at
        ' position 4, so each font read belongs to one run only.
        Dim big = text.Characters(1, 3).Font, small = text.Characters(5, 5).Font
        Assert.Equal({MsoTriState.msoTrue, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue}, {big.Bold, big.Italic, small.Bold, small.Italic})
        ' Color.RGB keeps red in the low byte and blue in the third, so red 255,0,0 reads &HFF and
        ' blue 0,0,255 reads &HFF0000.
        Assert.Equal({&HFF, &HFF0000}, {big.Color.RGB, small.Color.RGB})
        ' Only the ratio is checked: the 20 pt and 10 pt runs must keep small at half of big,
        ' whatever absolute size the shape ends with.
        Assert.Equal(big.Size / 2, small.Size)
    End Sub

    ''' <summary>The chart data rows of a made shape, cells joined by "|".</summary>
    Private Function DataRows(shapeName As String) As String()
        ' The result file is loaded afresh on each call. Single throws if no shape or several
        ' shapes have this name, so shape names within one test must be unique.
        Dim sh = XElement.Load(run.Result).Descendants("shape").Single(Function(e) e.@name = shapeName)
        ' Each row's c values are joined by "|", so a header row whose first cell is empty reads
        ' "|North|South".
        Return sh.<chart>.<data>.<row>.Select(Function(r) String.Join("|", r.<c>.Select(Function(c) c.Value))).ToArray()
    End Function

    <Fact>
    Public Sub Chart_FillsTheChartDataFromTheRangeAndRepointsTheSeries()
        ' By columns: categories down A2:A4, series North and South; by rows: categories along F1:G1.
        Dim d = run.Data
        ' Column layout: B1:C1 hold the series names, A2:A4 hold the categories Q1 to Q3, column B
        ' holds r and column C holds 10 × r. Row 2 therefore reads Q1, 2, 20.
        d.Cell("B1").Value = "North" : d.Cell("C1").Value = "South"
        For r As Integer = 2 To 4
            d.Cell(r, 1).Value = "Q" & (r - 1) : d.Cell(r, 2).Value = r : d.Cell(r, 3).Value = 10 * r
        Next
        ' Row layout in E1:G3: F1:G1 hold the categories, and E2 and E3 name the series East (1,
        ' 2) and West (3, 4).
        d.Cell("F1").Value = "Q1" : d.Cell("G1").Value = "Q2"
        d.Cell("E2").Value = "East" : d.Cell("F2").Value = 1 : d.Cell("G2").Value = 2
        d.Cell("E3").Value = "West" : d.Cell("F3").Value = 3 : d.Cell("G3").Value = 4
        ' The template chart starts with five stale rows of five cells, more than either new range
        ' has. The expected rows contain no "old", which shows the made data replaces the stale
        ' data rather than overwriting part of it.
        Dim oldData = <data><%= From r In Enumerable.Range(1, 5) Select <row><c>old</c><c>1</c><c>2</c><c>3</c><c>4</c></row> %></data>
        Dim byColumns = ExportModeRun.Linked(SM_ExportMode.Chart, "A1:C4", "0,0,400,300")
        ' The template has three series, but the range gives only two (North, South), so the extra
        ' series must go when the series are repointed.
        byColumns.Add(<chart><series name="a"/><series name="b"/><series name="c"/><%= oldData %></chart>)
        Dim byRows = ExportModeRun.Linked(SM_ExportMode.Chart, "E1:G3", "400,0,400,300")
        ' With plotBy="Rows", series are read along rows, so the single template series must
        ' become two, East and West.
        byRows.Add(<chart plotBy="Rows"><series name="a"/><%= oldData %></chart>)

        Dim shapes = run.Make(<slide><%= byColumns %><%= byRows %></slide>)(1).Shapes

        ' The formulas point at 'Sheet1', not at the workbook's Data sheet, and A1:C4 keeps its A1
        ' origin there. North takes B2:B4 and South takes C2:C4, both against categories A2:A4.
        Dim columnSeries = CType(shapes("A1:C4").Chart.SeriesCollection(), PowerPoint.SeriesCollection).Cast(Of PowerPoint.Series)
        Assert.Equal({"North|='Sheet1'!$A$2:$A$4|='Sheet1'!$B$2:$B$4", "South|='Sheet1'!$A$2:$A$4|='Sheet1'!$C$2:$C$4"}, columnSeries.Select(Function(s) s.Name & "|" & s.XValues & "|" & s.Values))
        Assert.Equal({"|North|South", "Q1|2|20", "Q2|3|30", "Q3|4|40"}, DataRows("A1:C4"))
        Dim rowSeries = CType(shapes("E1:G3").Chart.SeriesCollection(), PowerPoint.SeriesCollection).Cast(Of PowerPoint.Series)
        ' E1:G3 is also placed at A1, so every address shifts four columns left. Categories F1:G1
        ' become B1:C1, and East's values F2:G2 become B2:C2.
        Assert.Equal({"East|='Sheet1'!$B$1:$C$1|='Sheet1'!$B$2:$C$2", "West|='Sheet1'!$B$1:$C$1|='Sheet1'!$B$3:$C$3"}, rowSeries.Select(Function(s) s.Name & "|" & s.XValues & "|" & s.Values))
        Assert.Equal({"|Q1|Q2", "East|1|2", "West|3|4"}, DataRows("E1:G3"))
    End Sub

    <Fact>
    Public Sub Filename_InsertsThePictureNamedInTheCellRelativeToTheWorkbooksFolder()
        ' No resize tag is set, so the 40 × 20 picture is expected to take the box's own 200 ×
        ' 100.
        run.Image("pic.png", 40, 20)
        run.Data.Cell("A1").Value = "pic.png"
        ' A2 names a file that does not exist, which makes the shape fall back to a text box
        ' carrying the not-found message.
        run.Data.Cell("A2").Value = "missing.png"

        Dim shapes = run.Make(<slide>
                                  <%= ExportModeRun.Linked(SM_ExportMode.Filename, "A1", "10,20,200,100") %>
                                  <%= ExportModeRun.Linked(SM_ExportMode.Filename, "A2", "10,200,200,100") %>
                              </slide>)(1).Shapes

        Dim pic = shapes("A1")
        Assert.Equal({MsoShapeType.msoPicture, MsoShapeType.msoTextBox}, {pic.Type, shapes("A2").Type})
        Assert.Equal({10.0F, 20.0F, 200.0F, 100.0F}, {pic.Left, pic.Top, pic.Width, pic.Height})
        ' The result XML records the full path made by joining run.Folder with the bare cell text,
        ' which shows the name is resolved against the workbook's folder.
        Assert.Equal(Path.Combine(run.Folder, "pic.png"), XElement.Load(run.Result).Descendants("shape").Single(Function(e) e.@name = "A1").@picture)
        ' The message quotes the same combined path, so it shows which absolute file was looked
        ' for.
        Assert.Equal("File """ & Path.Combine(run.Folder, "missing.png") & """ not found in Excel", shapes("A2").TextFrame.TextRange.Text)
    End Sub

    ''' <summary>A picture four times as wide as high in a box 200 × 100 (A) and one 200 × 20 (B).</summary>
    <Theory>
    <InlineData(SM_ResizeMode.NoResize, "200x100", "200x20")>
    <InlineData(SM_ResizeMode.ResizeHeight, "200x50", "200x50")>
    <InlineData(SM_ResizeMode.ResizeWidth, "400x100", "80x20")>
    <InlineData(SM_ResizeMode.ScaleToFit, "200x50", "80x20")>
    Public Sub Resize_FitsThePictureToTheBoxPerMode(mode As SM_ResizeMode, a As String, b As String)
        ' Box A is 200 × 100. ResizeHeight keeps width 200 and gives height 200 / 4 = 50.
        ' ResizeWidth keeps height 100 and gives width 4 × 100 = 400. ScaleToFit takes
        ' min(200/400, 100/100) = 0.5, giving 200 × 50. In box B (200 × 20), ScaleToFit takes
        ' min(0.5, 0.2) = 0.2, giving 80 × 20.
        run.Image("wide.png", 400, 100)
        run.Data.Cell("A1").Value = "wide.png"
        ' Both shapes link the same cell, so one is written A1 and the other $A$1 to give them
        ' distinct names for the lookup.
        Dim shapes = run.Make(<slide>
                                  <%= ExportModeRun.Linked(SM_ExportMode.Filename, "A1", "100,100,200,100", SM_Shape.TAG_ResizeMode, mode) %>
                                  <%= ExportModeRun.Linked(SM_ExportMode.Filename, "$A$1", "100,300,200,20", SM_Shape.TAG_ResizeMode, mode) %>
                              </slide>)(1).Shapes

        ' Whole-number Single sizes print without a decimal part, which lets "200x50" match.
        Assert.Equal({a, b}, {shapes("A1"), shapes("$A$1")}.Select(Function(s) s.Width & "x" & s.Height))
    End Sub

    ''' <summary>A square picture fitted into a box 200 wide (A) and one 200 high (B).</summary>
    <Theory>
    <InlineData(SM_HorizontalAlignment.Left, SM_VerticalAlignment.Top, 100, 100)>
    <InlineData(SM_HorizontalAlignment.Center, SM_VerticalAlignment.Middle, 150, 150)>
    <InlineData(SM_HorizontalAlignment.Right, SM_VerticalAlignment.Bottom, 200, 200)>
    Public Sub Alignment_PlacesTheResizedPictureInItsBox(horizontal As SM_HorizontalAlignment, vertical As SM_VerticalAlignment, left As Single, top As Single)
        ' With ScaleToFit, the 100 × 100 picture fills 100 × 100 in both boxes. That leaves 100
        ' points to spare across box A (200 × 100) and 100 down box B (100 × 200).
        run.Image("square.png", 100, 100)
        run.Data.Cell("A1").Value = "square.png"
        ' The same tag pairs go to both shapes, passed to Linked as one array in its trailing
        ' argument.
        Dim tags As Object() = {SM_Shape.TAG_ResizeMode, SM_ResizeMode.ScaleToFit, SM_Shape.TAG_HorizontalAlignment, horizontal, SM_Shape.TAG_VerticalAlignment, vertical}
        Dim shapes = run.Make(<slide>
                                  <%= ExportModeRun.Linked(SM_ExportMode.Filename, "A1", "100,0,200,100", tags) %>
                                  <%= ExportModeRun.Linked(SM_ExportMode.Filename, "$A$1", "0,100,100,200", tags) %>
                              </slide>)(1).Shapes

        ' Only the axis with room to spare is checked. A's Left is 100 for Left, 100 + 100/2 = 150
        ' for Center and 100 + 100 = 200 for Right. B's Top works the same way from its box top of
        ' 100.
        Assert.Equal({left, top}, {shapes("A1").Left, shapes("$A$1").Top})
        Assert.Equal({100.0F, 100.0F}, {shapes("A1").Width, shapes("$A$1").Height})
    End Sub

    ''' <summary>A text box at 100, 100, 200 × 100 scaled by 0.5 across and 2 down from its anchors.</summary>
    <Theory>
    <InlineData(SM_ScaleXAnchor.None, SM_ScaleYAnchor.None, 150, 50)>
    <InlineData(SM_ScaleXAnchor.Left, SM_ScaleYAnchor.Top, 100, 100)>
    <InlineData(SM_ScaleXAnchor.Right, SM_ScaleYAnchor.Bottom, 200, 0)>
    Public Sub Scaling_ScalesTheShapeByTheCellsFromItsAnchors(anchorX As SM_ScaleXAnchor, anchorY As SM_ScaleYAnchor, left As Single, top As Single)
        ' B1 and B2 are reached through the scale tags: width becomes 200 × 0.5 = 100 and height
        ' becomes 100 × 2 = 200.
        run.Data.Cell("A1").Value = "scaled"
        run.Data.Cell("B1").Value = 0.5
        run.Data.Cell("B2").Value = 2
        Dim sh = run.Make(<slide><%= ExportModeRun.Linked(SM_ExportMode.Text, "A1", "100,100,200,100",
                                         SM_Shape.TAG_EnableScaling, "True", SM_Shape.TAG_ScaleX, "Data!$B$1", SM_Shape.TAG_ScaleY, "Data!$B$2",
                                         SM_Shape.TAG_ScaleXAnchor, anchorX, SM_Shape.TAG_ScaleYAnchor, anchorY) %></slide>)(1).Shapes(1)

        ' The anchor decides which point stays put. Left/Top keep 100, 100. Right keeps the right
        ' edge at 300, so left = 200; Bottom keeps the bottom at 200, so top = 0. None keeps the
        ' centre (200, 150), so left = 150 and top = 50.
        Assert.Equal({left, top, 100.0F, 200.0F}, {sh.Left, sh.Top, sh.Width, sh.Height})
    End Sub

    <Fact>
    Public Sub LinkedElement_TakesTheLinkedDataAndBreaksTheLinkUnlessToldToKeepIt()
        ' This separate workbook is the link source for both chart shapes: sheet Sales with header
        ' B1 and one row, Q1 and 7.
        Dim linkedFile As String = Path.Combine(run.Folder, "linked.xlsx")
        Using linked As New XLWorkbook
            Dim ws = linked.Worksheets.Add("Sales")
            ws.Cell("B1").Value = "Sales" : ws.Cell("A2").Value = "Q1" : ws.Cell("B2").Value = 7
            linked.SaveAs(linkedFile)
        End Using
        ' LinkedElement shapes have no source address, so each is named explicitly. Each is linked
        ' to linked.xlsx!Sales and carries stale chart data of one "old" row.
        Dim chart = Function(name As String, tags As Object()) As XElement
                        Dim e = ExportModeRun.Linked(SM_ExportMode.LinkedElement, "", "0,0,300,200", tags)
                        e.SetAttributeValue("name", name)
                        e.Add(New XAttribute("link", linkedFile & "!Sales"), <chart><series name="Old"/><data><row><c>old</c></row></data></chart>)
                        Return e
                    End Function

        ' Broken passes no tags, so BreakLink takes its default; Kept sets it to False.
        Dim shapes = run.Make(<slide><%= chart("Broken", {}) %><%= chart("Kept", {SM_Shape.TAG_BreakLink, "False"}) %></slide>)(1).Shapes

        ' Once the link is broken, SourceFullName reads "NULL" and the chart data is no longer
        ' linked. The kept shape still names the file and sheet.
        Assert.Equal({"NULL", linkedFile & "!Sales"}, {shapes("Broken").LinkFormat.SourceFullName, shapes("Kept").LinkFormat.SourceFullName})
        Assert.Equal({False, True}, {shapes("Broken").Chart.ChartData.IsLinked, shapes("Kept").Chart.ChartData.IsLinked})
        ' Only the broken chart's data is refreshed from Sales; the kept chart's result XML still
        ' holds its stale row.
        Assert.Equal({"|Sales", "Q1|7"}, DataRows("Broken"))
        Assert.Equal({"old"}, DataRows("Kept"))
    End Sub
End Class
