Imports GarveVio
Imports Microsoft.Office.Core
Imports SlideFabLogic
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The licence gate of the make run: each slide fills only its first two linked shapes unless the
''' licence result is the full version. No test forges a valid licence for a run.
''' </summary>
<Collection("Statistics")>
Public Class LicenceGateTests
    Private ReadOnly log As New AltaVel.HSLogger(log4net.LogManager.GetLogger(GetType(LicenceGateTests)))

    ''' <summary>
    ''' Makes a slide of three text boxes linked to Data!A1:A3 as one variant of a run does, and
    ''' returns the texts of the boxes.
    ''' </summary>
    Private Function MakeSlide(validation As LicenseValidation) As String()
        Dim wb As Excel.Workbook = (New Excel.Application).Workbooks.Add()
        Dim sheet As Excel.Worksheet = wb.Worksheets(1)
        sheet.Name = "Data"
        Dim pres As PowerPoint.Presentation = (New PowerPoint.Application).Presentations.Add()
        Dim slide As PowerPoint.Slide = pres.Slides.Add(1, 12)
        For i As Integer = 1 To 3
            sheet.Range("A" & i).Value = "value " & i
            Dim box As PowerPoint.Shape = slide.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 0, 60 * i, 200, 50)
            box.TextFrame.TextRange.Text = "template"
            PowerpointFunctions.WriteTag(box, SM_Shape.TAG_ShapeSource, "Data!A" & i)
        Next

        Dim am As New AutomationMaker("16.0", True, validation) With {.OutputPresentationPartitionSizeInSlidesWithInputSlides = Integer.MaxValue}
        Dim maker As New SM_Presentation(pres, log) With {.VM = New VariantMaker With {.AM = am}}
        Statistics.Start("template")
        Assert.Equal(1, maker.Make(wb, Nothing, Nothing, New Dictionary(Of String, PowerPoint.Shape), sheet, pres, log))

        Return Enumerable.Range(1, 3).Select(Function(i) slide.Shapes(i).TextFrame.TextRange.Text).ToArray
    End Function

    <Fact>
    Public Sub WithoutAValidatedLicenceOnlyTheFirstTwoLinkedShapesAreFilled()
        Assert.Equal({"value 1", "value 2", "template"}, MakeSlide(New LicenseValidation))
    End Sub

    <Fact>
    Public Sub AValidLicenceResultIsTheFullVersion()
        Dim valid As New Licensee.LicenseActionResult(Licensee.LicenseActionResultType.Valid)
        Assert.True(valid.ResultType = AutomationMaker.AM_ValidationResultType.FullVersion)
        Assert.False((New LicenseValidation).LicenseValidatedInternal.ResultType = AutomationMaker.AM_ValidationResultType.FullVersion)
    End Sub

End Class
