Imports GarveVio
Imports Microsoft.Office.Core
Imports SlideFabLogic
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' A template shape's SLIDEFAB_ tags, as the settings pane writes them, read into SM_Shape's
''' settings, and the rule that picks the shapes a slide makes.
''' </summary>
Public Class SMShapeTests
    ''' <summary>
    ''' Writes SLIDEFAB_ tags onto text boxes with PowerpointFunctions.WriteTag and checks what
    ''' SM_Shape reads from them. This field gives each test instance its own application,
    ''' presentation and slide. TaggedShape takes tag names and values in turn.
    ''' </summary>
    Private ReadOnly slide As PowerPoint.Slide = (New PowerPoint.Application).Presentations.Add().Slides.Add(1, 12)

    Private Function TaggedShape(ParamArray tags As String()) As PowerPoint.Shape
        Dim sh As PowerPoint.Shape = slide.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 0, 0, 100, 50)
        ' The loop steps by two, so the array needs an even length; with an odd length, tags(i +
        ' 1) is out of range.
        For i As Integer = 0 To tags.Length - 1 Step 2
            PowerpointFunctions.WriteTag(sh, tags(i), tags(i + 1))
        Next
        Return sh
    End Function

    <Fact>
    Public Sub TagsAreReadIntoTheSettingsAndMissingOnesTakeTheDefaults()
        ' The pane stores the numbers of its Core names.
        Dim sh = TaggedShape(SM_Shape.TAG_ExportMode, CStr(CInt(Core.SMExportmode.PlainTextWithFormatting)),
                             SM_Shape.TAG_ResizeMode, CStr(CInt(Core.SMResizemode.KeepWidth)),
                             SM_Shape.TAG_VerticalAlignment, CStr(CInt(Core.SMVerticalAlignment.Bottom)),
                             SM_Shape.TAG_ScaleYAnchor, CStr(CInt(Core.SMScalingYAnchor.Up)),
                             SM_Shape.TAG_ShapeSource, "Data!B2",
                             SM_Shape.TAG_ShapeConditionMetActionDelete, False.ToString,
                             SM_Shape.TAG_SortChartSeriesColumnsDirectionSecondary, CStr(CInt(Core.SortOrder.xlDescending)))

        Dim s As New SM_Shape(sh, Nothing)

        ' The pane's Core numbers map to differently named settings: PlainTextWithFormatting reads
        ' as Text, KeepWidth as ResizeHeight, and Up as Top.
        Assert.Equal(SM_Shape.SM_ExportMode.Text, s.ExportMode)
        Assert.Equal(SM_Shape.SM_ResizeMode.ResizeHeight, s.ResizeMode)
        Assert.Equal(SM_Shape.SM_VerticalAlignment.Bottom, s.VerticalAlignment)
        Assert.Equal(SM_Shape.SM_ScaleYAnchor.Top, s.ScaleYAnchor)
        Assert.Equal("Data!B2", s.SourceAddress)
        Assert.False(s.ConditionMetActionDelete)
        ' Only the secondary direction is tagged, yet a pair comes back, with the primary
        ' direction at xlAscending.
        Assert.Equal({Microsoft.Office.Interop.Excel.XlSortOrder.xlAscending, Microsoft.Office.Interop.Excel.XlSortOrder.xlDescending}, s.SortChartSeriesColumnsDirection)

        ' An untagged shape shows the defaults, among them ConditionMetActionDelete and BreakLink
        ' both true.
        Dim d As New SM_Shape(TaggedShape(), Nothing)

        Assert.Equal(SM_Shape.SM_ExportMode.Text, d.ExportMode)
        Assert.Equal(SM_Shape.SM_ResizeMode.NoResize, d.ResizeMode)
        Assert.Equal(SM_Shape.SM_HorizontalAlignment.Left, d.HorizontalAlignment)
        Assert.Equal(SM_Shape.SM_ScaleXAnchor.None, d.ScaleXAnchor)
        Assert.True(d.ConditionMetActionDelete)
        Assert.True(d.BreakLink)
    End Sub

    <Theory>
    <InlineData(True, "SLIDEFAB_SHAPESOURCE", "Data!B2")>
    <InlineData(True, "SLIDEFAB_ENABLESCALING", "True")>
    <InlineData(True, "SLIDEFAB_SHAPECONDITION", "Data!C2")>
    <InlineData(False, "SLIDEFAB_SHAPECONDITION", "Data!C2", "SLIDEFAB_SHAPECONDITIONMETACTIONDELETE", "False")>
    <InlineData(False, "SLIDEFAB_ENABLESCALING", "False")>
    Public Sub AShapeIsMadeWhenLinkedScaledOrDeletedByItsCondition(inScope As Boolean, ParamArray tags As String())
        ' A shape is in scope with a source, with scaling on, or with a condition whose met action
        ' deletes it. A condition set not to delete, or scaling off, leaves it out.
        Assert.Equal(inScope, CBool(New SM_Shape(TaggedShape(tags), Nothing).IsInScope))
    End Sub

End Class
