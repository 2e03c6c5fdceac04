' The add-in's plumbing, as the VSTO designer generates it: the fields the runtime fills, and Globals.
Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    Friend CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection
    Friend WithEvents Application As Microsoft.Office.Interop.PowerPoint.Application

    Public Sub New(factory As Microsoft.Office.Tools.Factory, hostApplication As Object)
        MyBase.New(hostApplication)
        Globals.Factory = factory
    End Sub

    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        Me.Application = Me.GetHostItem(Of Microsoft.Office.Interop.PowerPoint.Application)()
        Globals.ThisAddIn = Me
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection()
    End Sub

End Class

Friend NotInheritable Class Globals

    Private Sub New()
    End Sub

    Friend Shared Property ThisAddIn As ThisAddIn
    Friend Shared Property Factory As Microsoft.Office.Tools.Factory
    Friend Shared ReadOnly Property Ribbons As ThisRibbonCollection
        Get
            Return New ThisRibbonCollection(Factory.GetRibbonFactory())
        End Get
    End Property

End Class

''' <summary>
''' The add-in's ribbons (Globals.Ribbons); the ribbon designer adds one property per ribbon.
''' </summary>
Partial Friend NotInheritable Class ThisRibbonCollection
    Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    Friend Sub New(factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)
    End Sub
End Class
