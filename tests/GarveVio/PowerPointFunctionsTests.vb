Imports System.ComponentModel
Imports GarveVio
Imports Microsoft.Office.Core
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' GarveVio's PowerPoint helpers on a presentation of the PowerPoint stand-in, as the make run
''' uses them on the template and the output.
''' </summary>
Public Class PowerPointFunctionsTests
    Private ReadOnly app As New PowerPoint.Application
    Private ReadOnly pres As PowerPoint.Presentation = app.Presentations.Add()

    Private Function AddSlide() As PowerPoint.Slide
        Return pres.Slides.Add(pres.Slides.Count + 1, 12)
    End Function

    <Fact>
    Public Sub TagsAreWrittenReadAndRemovedByPrefixOnPresentationSlideAndShape()
        Dim slide = AddSlide()
        Dim shape = slide.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 0, 0, 100, 50)

        PowerpointFunctions.WriteTag(pres, "slidefab_variants", "Data!A1:A3")
        PowerpointFunctions.WriteTag(pres, "SLIDEFAB_VARIANTS", "Data!B1:B3")
        PowerpointFunctions.WriteTag(pres, "OTHER", "kept")
        PowerpointFunctions.WriteTag(slide, "SLIDEFAB_LOOP", "3")
        PowerpointFunctions.WriteTag(slide, "OTHER", "kept")
        PowerpointFunctions.WriteTag(shape, "SLIDEFAB_SHAPESOURCE", "Data!B2")
        PowerpointFunctions.WriteTag(shape, "OTHER", "kept")

        Assert.Equal("Data!B1:B3", PowerpointFunctions.ReadTag(pres, "SLIDEFAB_VARIANTS"))
        Assert.Equal(2, pres.Tags.Count)
        Assert.Equal("3", PowerpointFunctions.ReadTag(slide, "SLIDEFAB_LOOP"))
        Assert.Equal("Data!B2", PowerpointFunctions.ReadTag(shape, "SLIDEFAB_SHAPESOURCE"))

        PowerpointFunctions.RemoveAllTagsStartingWith(pres, "SLIDEFAB_")
        PowerpointFunctions.RemoveAllTagsStartingWith(slide, "SLIDEFAB_")
        PowerpointFunctions.RemoveAllTagsStartingWith(shape, "SLIDEFAB_")

        For Each tags In {pres.Tags, slide.Tags, shape.Tags}
            Assert.Equal(1, tags.Count)
            Assert.Equal("OTHER", tags.Name(1))
            Assert.Equal("kept", tags.Value(1))
        Next
        Assert.Equal("", PowerpointFunctions.ReadTag(shape, "SLIDEFAB_SHAPESOURCE"))
    End Sub

    <Theory>
    <InlineData(ListSortDirection.Ascending, "1|2|10|a")>
    <InlineData(ListSortDirection.Descending, "a|10|2|1")>
    Public Sub SortSlidesByTagSortsNumericKeysAsNumbers(direction As ListSortDirection, expected As String)
        Dim first = AddSlide()
        For Each key In {"10", "a", "2", "1"}
            PowerpointFunctions.WriteTag(AddSlide(), "SORTKEY", key)
        Next

        PowerpointFunctions.SortSlidesByTag(pres, "SORTKEY", direction, 2)

        Assert.Same(first, pres.Slides(1))
        Dim keys = Enumerable.Range(2, 4).Select(Function(i) PowerpointFunctions.ReadTag(pres.Slides(i), "SORTKEY"))
        Assert.Equal(expected, String.Join("|", keys))
    End Sub

    <Fact>
    Public Sub ClosePresentationClosesAPresentationWithoutWindow()
        Dim hidden = app.Presentations.Add(MsoTriState.msoFalse)

        PowerpointFunctions.ClosePresentation(app, hidden.Name)

        Assert.DoesNotContain(hidden, app.Presentations.Cast(Of PowerPoint.Presentation))
        Assert.Contains(pres, app.Presentations.Cast(Of PowerPoint.Presentation))
    End Sub

    <Fact>
    Public Sub VersionCheckWorksWithoutTheLicensingKey()
        app.Version = "16.0"
        Assert.False(PowerpointFunctions.IsAtLeastPowerPoint365or2019(app))
    End Sub
End Class
