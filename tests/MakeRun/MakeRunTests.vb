Imports System.IO
Imports SlideFab.Tests.AddInRun
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The make run's features on templates and workbooks made for each (see MakeRunFixture: variants
''' 1, 2, 3 in Data!B1; C1 = B1*10, D1 = "Item "&amp;B1). Texts are each output slide's shape texts
''' joined by "|".
''' </summary>
<Collection("Statistics")>
Public Class MakeRunTests
    Implements IDisposable

    ''' <summary>
    ''' Runs the whole make on a template built for each test and checks the output's slide texts,
    ''' sections, notes, files, tags and log. A test first sets extra cells with f.Cells, usually
    ''' formulas on B1 so they differ per variant. It then writes the template's document tags and
    ''' slides and calls f.Make, whose returned path goes to Texts or Open. This field gives each
    ''' test instance its own fixture, disposed in Dispose.
    ''' </summary>
    Private ReadOnly f As New MakeRunFixture
    ''' <summary>
    ''' This empty list is for templates that set only slide-level tags.
    ''' </summary>
    Private ReadOnly noTags As String() = {}

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Dispose()
    End Sub

    Private Function Texts(file As String) As String()
        Return f.Run.Texts(file)
    End Function

    ''' <summary>
    ''' Opens a made file in the run's PowerPoint for checks that Texts cannot make, such as notes,
    ''' sections and tags.
    ''' </summary>
    Private Function Open(file As String) As PowerPoint.Presentation
        Return f.Run.PowerPoint.Presentations.Open(file)
    End Function

    <Fact>
    Public Sub AVariantWhoseConditionIsNotTrueMakesNoSlides()
        ' F1 is false only for variant 2, and the variant condition points at it, so only variants
        ' 1 and 3 give C1 texts (10 and 30).
        f.Cells("F1", "=B1<>2")
        f.Run.Template({"SLIDEFAB_VARIANTCONDITION", "Data!$F$1"}, <slide><%= Linked("C1") %></slide>)
        Assert.Equal({"10", "30"}, Texts(f.Make()))
    End Sub

    ''' <summary>Each line of a macro tag reaches Application.Run, before and after each variant's assignment; a quoted workbook's macro name ends before its parameters.</summary>
    <Fact>
    Public Sub MacrosTheHostCannotRunAreLoggedAndTheRunGoesOn()
        ' Each tag holds two lines. Before and Second run before each assignment; After 1,2 and a
        ' macro in another book run after it.
        f.Run.Template({"SLIDEFAB_CODEBEFOREASSIGNMENT", "Before" & vbCrLf & "Second", "SLIDEFAB_CODEAFTERASSIGNMENT", "After 1,2" & vbCrLf & "'other book.xlsm'!Other x"}, <slide><%= Linked("C1") %></slide>)
        ' Although every macro fails, all three variants still make their slide.
        Assert.Equal({"10", "20", "30"}, Texts(f.Make()))
        Dim errors = f.Logged(log4net.Core.Level.Error).Where(Function(m) m.Contains("Error running VBA code")).ToArray
        ' Three variants mean each macro is logged three times, named with the template workbook
        ' 'model.xlsx' in front.
        Assert.Equal({3, 3, 3}, {"Before", "Second", "After"}.Select(Function(n) errors.Count(Function(m) m.Contains("'model.xlsx'!" & n))))
        Assert.Equal(3, errors.Count(Function(m) m.Contains("""command"":""'other book.xlsm'!Other""")))
    End Sub

    <Fact>
    Public Sub ALoopedSlideIsMadeOncePerIterationAndDeletedForACountOfZero()
        ' F1 joins the variant to the iterator G1, and H1 = B1 − 1 sets the count. Variant 1 loops
        ' zero times, so its slide is deleted. Variant 2 makes 2-1, and variant 3 makes 3-1 and
        ' 3-2.
        f.Cells("F1", "=B1&""-""&G1", "H1", "=B1-1")
        f.Run.Template(noTags, <slide>
                               <tag name="SLIDEFAB_SLIDELOOPITERATOR" value="Data!$G$1"/>
                               <tag name="SLIDEFAB_SLIDELOOPCOUNT" value="Data!$H$1"/>
                               <%= Linked("F1") %>
                           </slide>)
        Assert.Equal({"2-1", "3-1", "3-2"}, Texts(f.Make()))
    End Sub

    ''' <summary>F1 is false for variant 2: the conditioned slide goes, the shape to delete goes, the shape to ignore keeps its template text. G1's text is no met condition either: its shape goes in every variant, and the next is made.</summary>
    <Fact>
    Public Sub SlideAndShapeConditions()
        f.Cells("F1", "=B1<>2", "G1", "no")
        f.Run.Template(noTags,
                   <slide><tag name="SLIDEFAB_SLIDECONDITION" value="Data!$F$1"/><%= Linked("C1") %></slide>,
                   <slide>
                       <%= Linked("C1", "SLIDEFAB_SHAPECONDITION", "Data!$F$1") %>
                       <%= Linked("D1", "SLIDEFAB_SHAPECONDITION", "Data!$F$1", "SLIDEFAB_SHAPECONDITIONMETACTIONDELETE", "False") %>
                   </slide>,
                   <slide><%= Linked("D1", "SLIDEFAB_SHAPECONDITION", "Data!$G$1") %><%= Linked("C1") %></slide>)
        ' Slides come out per variant in template order. Variant 1 gives 10, then 10|Item 1, then
        ' 10. Variant 2 loses slide 1; slide 2 drops its C1 shape and leaves D1's "template" text;
        ' slide 3 gives 20. Variant 3 mirrors variant 1 with 30.
        Assert.Equal({"10", "10|Item 1", "10", "template", "20", "30", "30|Item 3", "30"}, Texts(f.Make()))
    End Sub

    <Fact>
    Public Sub NotesGoIntoTheNotesPagesBodyPlaceholder()
        f.Run.Template(noTags, <slide>
                               <tag name="SLIDEFAB_SLIDENOTES" value="Data!$D$1"/>
                               <%= Linked("C1") %>
                               <notes><shape type="Placeholder" placeholder="Body"><run>notes</run></shape></notes>
                           </slide>)
        Dim output = Open(f.Make())
        ' Placeholders(1) on each notes page is the body placeholder, and it carries D1 of that
        ' variant instead of the template's "notes".
        Assert.Equal({"Item 1", "Item 2", "Item 3"}, output.Slides.Cast(Of PowerPoint.Slide).Select(Function(s) s.NotesPage.Shapes.Placeholders(1).TextFrame.TextRange.Text))
    End Sub

    ''' <summary>Sort values 9, 10, 1 for variants 1, 2, 3 sort as numbers (as text 10 would come before 9).</summary>
    <Theory>
    <InlineData("0", New String() {"30", "10", "20"})>
    <InlineData("1", New String() {"20", "10", "30"})>
    Public Sub CustomSortOrderSortsBySortCellValue(direction As String, expected As String())
        f.Cells("I1", "=IF(B1=1,9,IF(B1=2,10,1))")
        f.Run.Template({"SLIDEFAB_CUSTOMSORTORDER", "True", "SLIDEFAB_CUSTOMSORTORDERDIRECTION", direction, "SLIDEFAB_CUSTOMSORTORDERDIRECTIONCELL", "Data!$I$1"},
                   <slide><%= Linked("C1") %></slide>)
        ' Direction "0" sorts ascending (1, 9, 10), giving variants 3, 1, 2, or 30, 10, 20.
        ' Direction "1" sorts descending (10, 9, 1), giving 20, 10, 30.
        Assert.Equal(expected, Texts(f.Make()))
    End Sub

    <Fact>
    Public Sub EachVariantStartsASectionNamedAfterIt()
        f.Run.Template({"SLIDEFAB_CREATESECTIONS", "True"}, <slide><%= Linked("C1") %></slide>, <slide><%= Linked("D1") %></slide>)
        Dim sections = Open(f.Make()).SectionProperties
        Assert.Equal({"1", "2", "3"}, Enumerable.Range(1, sections.Count).Select(Function(i) sections.Name(i)))
        ' Each variant makes two slides, so its section starts at slide 1, 3 or 5.
        Assert.Equal({1, 3, 5}, Enumerable.Range(1, sections.Count).Select(Function(i) sections.FirstSlide(i)))
    End Sub

    <Fact>
    Public Sub DecompositionWritesOneFilePerVariantNamedByTheFileNameCellEachWithAPdfCopy()
        ' J1 gives the names part1 to part3. The folder gets a .pptx and a .pdf for each, while
        ' the main output still holds all three slides.
        f.Cells("J1", "=""part""&B1")
        f.Run.Template({"SLIDEFAB_DECOMPOSEOUTPUT", "True", "SLIDEFAB_DECOMPOSEOUTPUTFILENAME", "Data!$J$1", "SLIDEFAB_ALSOSAVEPDF", "True"}, <slide><%= Linked("C1") %></slide>)
        Assert.Equal({"10", "20", "30"}, Texts(f.Make()))
        Assert.Equal({"10"}, Texts(Path.Combine(f.Run.Folder, "part1.pptx")))
        Assert.Equal({"20"}, Texts(Path.Combine(f.Run.Folder, "part2.pptx")))
        Assert.Equal({"30"}, Texts(Path.Combine(f.Run.Folder, "part3.pptx")))
        ' The order of Directory.GetFiles is not guaranteed, so the names are sorted before
        ' comparing.
        Assert.Equal({"part1.pdf", "part2.pdf", "part3.pdf"}, Directory.GetFiles(f.Run.Folder, "*.pdf").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub DecompositionWritesTheLastFileWhenTheVariantValueIsEmpty()
        f.Cells("J1", "part")
        ' An empty variants tag still makes one variant. Its C1 reads 0, and J1's fixed text names
        ' the single part file.
        f.Run.Template({"SLIDEFAB_VARIANTS", "", "SLIDEFAB_DECOMPOSEOUTPUT", "True", "SLIDEFAB_DECOMPOSEOUTPUTFILENAME", "Data!$J$1"}, <slide><%= Linked("C1") %></slide>)
        f.Make()
        Assert.Equal({"0"}, Texts(Path.Combine(f.Run.Folder, "part.pptx")))
    End Sub

    <Fact>
    Public Sub PartitionsSmallerThanTheSlidesMadeGiveTheSameOutput()
        f.Cells("F1", "=B1&""-""&G1")
        f.Run.Template(noTags, <slide>
                               <tag name="SLIDEFAB_SLIDELOOPITERATOR" value="Data!$G$1"/>
                               <tag name="SLIDEFAB_SLIDELOOPCOUNT" value="Data!$B$1"/>
                               <%= Linked("F1") %>
                           </slide>)
        ' The loop count is B1 itself, so the variants make 1 + 2 + 3 = 6 slides. Written in
        ' partitions of 2, they must still come back in this order.
        Assert.Equal({"1-1", "2-1", "2-2", "3-1", "3-2", "3-3"}, Texts(f.Make(partitionSize:=2)))
        Assert.Equal(2, f.Logged(log4net.Core.Level.Info).Count(Function(m) m.Contains("Collecting slides from decomposition file")))
    End Sub

    <Fact>
    Public Sub WithoutAnAbsoluteFileNameTheOutputIsSavedUnderTheRelativeOneBesideTheTemplate()
        ' No output path is passed, so the relative file-name tag decides where the output goes,
        ' and it is looked for in the template's folder.
        f.Run.Template({"SLIDEFAB_POWERPOINTFILENAMERELATIVE", "relative.xml"}, <slide><%= Linked("C1") %></slide>)
        f.Make(toOutputPath:=False)
        Assert.Equal({"10", "20", "30"}, Texts(Path.Combine(f.Run.Folder, "relative.xml")))
    End Sub

    <Fact>
    Public Sub TheOutputKeepsNoSlideFabTags()
        ' The template sets a document tag, a slide tag and two linked shapes, so every level that
        ' could keep a SLIDEFAB_ tag is present.
        f.Run.Template({"SLIDEFAB_CREATESECTIONS", "True"}, <slide><tag name="SLIDEFAB_SLIDENOTES" value="Data!$D$1"/><%= Linked("C1") %><%= Linked("D1") %></slide>)
        Dim output = Open(f.Make())
        Dim tags As New List(Of PowerPoint.Tags) From {output.Tags}
        For Each s As PowerPoint.Slide In output.Slides
            tags.Add(s.Tags)
            tags.AddRange(s.Shapes.Cast(Of PowerPoint.Shape).Select(Function(sh) sh.Tags))
        Next
        ' Tags collections are indexed from 1, so each is paired with 1 to Count to read every
        ' name.
        Assert.Empty(From t In tags, i In Enumerable.Range(1, t.Count) Where t.Name(i).StartsWith("SLIDEFAB_") Select t.Name(i))
        Assert.Equal(3, output.Slides.Count)
    End Sub
End Class
