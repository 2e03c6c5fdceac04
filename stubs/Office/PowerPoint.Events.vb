' Stand-in for the PowerPoint object model (Microsoft.Office.Interop.PowerPoint): the application
' events the add-in handles, and the selection they hand over. No PowerPoint window exists here,
' so nothing raises them.
Namespace Microsoft.Office.Interop.PowerPoint

    Partial Public Class Application
        Public Event WindowActivate(Pres As Presentation, Wn As DocumentWindow)
        Public Event WindowSelectionChange(Sel As Selection)
        Public Event PresentationCloseFinal(Pres As Presentation)
    End Class

    Public Enum PpSelectionType
        ppSelectionNone = 0
        ppSelectionShapes = 2
        ppSelectionText = 3
    End Enum

    ''' <summary>What is selected in a window: slides, shapes or text in a shape.</summary>
    Public Class Selection
        Public Property Type As PpSelectionType
        Public Property ShapeRange As ShapeRange
        Public Property SlideRange As SlideRange
    End Class

End Namespace
