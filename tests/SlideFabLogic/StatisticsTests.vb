Imports GarveVio
Imports SlideFabLogic

''' <summary>
''' The make run's progress model as SM_Presentation, SM_Slide and SM_Shape feed it: items opened
''' with Add, closed with CurrentStop, counted by scope, inclusion and result.
''' </summary>
<Collection("Statistics")>
Public Class StatisticsTests

    ''' <summary>A shape as SM_Shape.Make reports it: it always stops with Start.</summary>
    Private Shared Sub MakeShape(mode As SM_Shape.SM_ExportMode, included As Boolean, failure As LoggingEventType)
        Statistics.Add("shape", Statistics.StatItemLevel.Shape)
        Statistics.CurrentMarkInScope()
        Statistics.CurrentSetExportMode(mode)
        If Not included Then Statistics.CurrentMarkExcluded()
        If failure <> LoggingEventType.None Then Statistics.CurrentReportResult(failure, "failed")
        Statistics.CurrentStop(LoggingEventType.Start)
    End Sub

    <Fact>
    Public Sub ShapesMadeCountAsOKUnlessExcludedOrFailed()
        Statistics.Start("template.pptx")
        Statistics.Add("A", Statistics.StatItemLevel.Variant)
        Statistics.Add(Nothing, Statistics.StatItemLevel.Presentation)
        Statistics.Add("Slide 1", Statistics.StatItemLevel.Slide)
        Statistics.Add("1", Statistics.StatItemLevel.Loop)
        MakeShape(SM_Shape.SM_ExportMode.Text, True, LoggingEventType.None)
        MakeShape(SM_Shape.SM_ExportMode.Text, False, LoggingEventType.None)
        MakeShape(SM_Shape.SM_ExportMode.Chart, True, LoggingEventType.Exception)
        ' A shape that is not in scope counts nowhere.
        Statistics.Add("outside", Statistics.StatItemLevel.Shape)
        Statistics.CurrentStop(LoggingEventType.Start)

        ' A second loop replaces the first on the open path, under the same slide.
        Statistics.Add("2", Statistics.StatItemLevel.Loop)
        Statistics.CurrentMarkExcluded()
        For i As Integer = 1 To 5
            Assert.False(Statistics.Completed)
            Statistics.CurrentStop(LoggingEventType.Information)
        Next

        Assert.True(Statistics.Completed)
        Assert.Equal(1, Statistics.NumVariantsIncluded)
        Assert.Equal(1, Statistics.NumSlides)
        Assert.Equal(2, Statistics.NumLoops)
        Assert.Equal(1, Statistics.NumLoopsIncluded)
        Assert.Equal(2, Statistics.NumLoopsForCurrentSlide)
        Assert.Equal(3, Statistics.NumShapesInScope)
        Assert.Equal(2, Statistics.NumShapesInScopeIncluded)
        Assert.Equal(1, Statistics.NumShapesInScopeIncludedOK)
        Assert.Equal(1, Statistics.NumShapesInScopeIncludedOKText)
        Assert.Equal(1, Statistics.NumShapesInScopeIncludedChart)
        Assert.Equal(0, Statistics.NumShapesInScopeIncludedOKChart)
    End Sub

End Class
