' Stand-in for the VSTO runtime: Microsoft.Office.Tools.CustomTaskPane and CustomTaskPaneCollection,
' the add-in's task panes, each holding a Windows Forms user control. No window shows them here.
Namespace Microsoft.Office.Tools

    Public Class CustomTaskPane

        Private m_Visible As Boolean

        Public Event VisibleChanged As EventHandler

        Friend Sub New(control As UserControl, title As String)
            ' The title argument is dropped in this stub, unlike VSTO, whose CustomTaskPane keeps
            ' it in its Title property.
            Me.Control = control
        End Sub

        Public ReadOnly Property Control As UserControl
        Public Property DockPosition As Microsoft.Office.Core.MsoCTPDockPosition = Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight

        Public Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set(value As Boolean)
                If value <> m_Visible Then
                    m_Visible = value
                    RaiseEvent VisibleChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property

    End Class

    Public Class CustomTaskPaneCollection

        Private ReadOnly m_Panes As New List(Of CustomTaskPane)

        Public Function Add(control As UserControl, title As String) As CustomTaskPane
            Dim pane As New CustomTaskPane(control, title)
            m_Panes.Add(pane)
            Return pane
        End Function

        Public Sub Remove(customTaskPane As CustomTaskPane)
            m_Panes.Remove(customTaskPane)
        End Sub

    End Class

End Namespace
