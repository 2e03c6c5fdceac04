' Stand-in for the VSTO runtime: Microsoft.Office.Tools.Factory, which makes the runtime's objects
' for an add-in (Globals.Factory).
Namespace Microsoft.Office.Tools

    Public Class Factory

        Private ReadOnly m_RibbonFactory As New Ribbon.RibbonFactory

        Public Function GetRibbonFactory() As Ribbon.RibbonFactory
            Return m_RibbonFactory
        End Function

        Public Function CreateCustomTaskPaneCollection() As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection()
        End Function

    End Class

End Namespace
