Imports SlideFab.Tests.AddInRun

''' <summary>
''' AutomationMaker.PreFlight's findings for a template with a non-numeric loop count and shapes
''' linked to a missing, an empty and a hard-coded source, one whose condition is text, and a
''' slide whose condition cell shows an error.
''' </summary>
<Collection("Statistics")>
Public Class PreflightTests
    Implements IDisposable

    Private ReadOnly f As New MakeRunFixture

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Dispose()
    End Sub

    <Fact>
    Public Sub PreflightReportsTheTemplatesFaults()
        f.Cells("K1", "many", "L1", "=1/0")
        f.Run.Template({}, <slide>
                           <tag name="SLIDEFAB_SLIDELOOPITERATOR" value="Data!$G$1"/>
                           <tag name="SLIDEFAB_SLIDELOOPCOUNT" value="Data!$K$1"/>
                           <%= Linked("C1") %>
                       </slide>,
                       <slide><%= Linked("Missing!A1") %><%= Linked("Z1") %><%= Linked("A3") %><%= Linked("C1") %><%= Linked("C1", "SLIDEFAB_SHAPECONDITION", "Data!$K$1") %></slide>,
                       <slide><tag name="SLIDEFAB_SLIDECONDITION" value="Data!$L$1"/></slide>)
        Dim loops = f.PreFlight().Single().PFSlideLoops
        Assert.True(loops(0).ErrorLoopCountNotNumeric)
        Assert.Empty(loops(0).PFSlides)
        Dim shapes = loops(1).PFSlides.Single().PFShapes
        Assert.Equal({True, False, False, False, False}, shapes.Select(Function(s) s.ErrorSourceRangeCorrupted))
        Assert.Equal({False, True, False, False, False}, shapes.Select(Function(s) s.ErrorSourceRangeEmpty))
        Assert.Equal({False, True, True, False, False}, shapes.Select(Function(s) s.ErrorSourceRangeHardcoded))
        Assert.Equal({True, True, True, False, False}, shapes.Select(Function(s) s.HasError))
        Assert.True(loops(2).PFSlides.Single().ErrorConditionRangeError)
    End Sub
End Class
