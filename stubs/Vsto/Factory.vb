' Stand-in for the VSTO runtime: Microsoft.Office.Tools.Factory, which makes the runtime's objects
' for an add-in (Globals.Factory).
Namespace Microsoft.Office.Tools

    Public Class Factory

        Public Function CreateCustomTaskPaneCollection() As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection()
        End Function

    End Class

End Namespace
