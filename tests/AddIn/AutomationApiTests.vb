Imports System.IO

''' <summary>
''' The add-in's COM automation API as an Excel macro calls it: late-bound, on the object the
''' add-in hands out after its start, making slides from a template and a workbook.
''' </summary>
<Collection("Statistics")>
Public Class AutomationApiTests
    Implements IDisposable

    Private ReadOnly run As New AddInRun
    Private ReadOnly expected As String() = {"10|Item 1", "20|Item 2", "30|Item 3"}

    Public Sub Dispose() Implements IDisposable.Dispose
        run.Dispose()
    End Sub

    ''' <summary>A template whose one slide links the first shapeCount cells of C1:E1, with presentation tags (name and value in turn).</summary>
    Private Function Template(shapeCount As Integer, ParamArray tags As String()) As String
        Return run.Template(tags, <slide><%= From c In {"C1", "D1", "E1"}.Take(shapeCount) Select AddInRun.Linked(c) %></slide>)
    End Function

    <Fact>
    Public Sub Hello()
        Assert.Equal("Hi", run.Api.Hello())
    End Sub

    <Fact>
    Public Sub MakeSlidesFromXlsxPath_MakesOneSlidePerVariantAtTheGivenPath()
        Dim output As String = Path.Combine(run.Folder, "result.xml")
        run.Api.MakeSlidesFromXlsxPath(Template(2), run.WorkbookPath, output)
        Assert.Equal(expected, run.Texts(output))
        ' A workbook that cannot be opened fails the call and leaves no template open.
        Assert.ThrowsAny(Of Exception)(Sub() run.Api.MakeSlidesFromXlsxPath(Template(2), Path.Combine(run.Folder, "missing.xlsx"), output))
        Assert.Equal(0, run.PowerPoint.Presentations.Count)
    End Sub

    <Fact>
    Public Sub MakeSlidesFromWb_ResolvesARelativeTemplateAgainstTheWorkbookFolder()
        Dim wb = run.OpenWorkbook()
        Template(2)
        Dim output As String = Path.Combine(run.Folder, "result.xml")
        run.Api.MakeSlidesFromWb("template.xml", wb, output)
        wb.Close(False)
        Assert.Equal(expected, run.Texts(output))
    End Sub

    ''' <summary>
    ''' The output goes to the given path; without one, to the absolute tag's path if its folder
    ''' exists, else to the relative tag's path in the template's folder, else beside the template
    ''' under its name and a time stamp. Paths are relative to the test's folder.
    ''' </summary>
    <Theory>
    <InlineData("given.xml", "absolute.xml", "relative.xml", "given.xml")>
    <InlineData(Nothing, "absolute.xml", "relative.xml", "absolute.xml")>
    <InlineData(Nothing, "missing/absolute.xml", "relative.xml", "relative.xml")>
    <InlineData(Nothing, "missing/absolute.xml", "missing/relative.xml", "template2*.xml")>
    Public Sub MakeSlides_SavesAtTheGivenPathOrTheOutputTagsPath(given As String, absolute As String, relative As String, expectedFile As String)
        Dim p = run.PowerPoint.Presentations.Open(Template(2, "SLIDEFAB_POWERPOINTFILENAMEABSOLUTE", Path.Combine(run.Folder, absolute), "SLIDEFAB_POWERPOINTFILENAMERELATIVE", relative))
        Dim wb = run.OpenWorkbook()
        If given Is Nothing Then
            run.Api.MakeSlides(p, wb)
        Else
            run.Api.MakeSlides(p, wb, Path.Combine(run.Folder, given))
        End If
        p.Close()
        wb.Close(False)
        Assert.Equal(expected, run.Texts(Directory.GetFiles(run.Folder, expectedFile).Single()))
    End Sub

    <Fact>
    Public Sub UnlicensedRun_FillsOnlyTheFirstTwoLinkedShapesOfASlide()
        Dim output As String = Path.Combine(run.Folder, "result.xml")
        run.Api.MakeSlidesFromXlsxPath(Template(3), run.WorkbookPath, output)
        Assert.Equal(expected.Select(Function(t) t & "|template"), run.Texts(output))
    End Sub
End Class
