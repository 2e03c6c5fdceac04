' Stand-in for the VSTO runtime: Microsoft.Office.Tools.Ribbon, the classes a ribbon designer file
' builds. No Office draws a ribbon here: the controls hold their properties, and whoever plays
' Office raises Load (the add-in's start) and Click (PerformClick, as a user's click).
Imports System.ComponentModel
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Tools.Ribbon

    Public Delegate Sub RibbonControlEventHandler(sender As Object, e As RibbonControlEventArgs)
    Public Delegate Sub RibbonUIEventHandler(sender As Object, e As RibbonUIEventArgs)

    Public Class RibbonControlEventArgs
        Inherits EventArgs

        Public Sub New(control As RibbonControl)
            Me.Control = control
        End Sub

        Public ReadOnly Property Control As RibbonControl
    End Class

    Public Class RibbonUIEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>Makes the ribbon's parts and knows the ribbons made with it.</summary>
    Public Class RibbonFactory
        Friend ReadOnly Ribbons As New List(Of RibbonBase)

        Public Function CreateRibbonTab() As RibbonTab
            Return New RibbonTab
        End Function

        Public Function CreateRibbonGroup() As RibbonGroup
            Return New RibbonGroup
        End Function

        Public Function CreateRibbonButton() As RibbonButton
            Return New RibbonButton
        End Function

        Public Function CreateRibbonSplitButton() As RibbonSplitButton
            Return New RibbonSplitButton
        End Function

        Public Function CreateRibbonToggleButton() As RibbonToggleButton
            Return New RibbonToggleButton
        End Function

        Public Function CreateRibbonCheckBox() As RibbonCheckBox
            Return New RibbonCheckBox
        End Function

        Public Function CreateRibbonGallery() As RibbonGallery
            Return New RibbonGallery
        End Function

        Public Function CreateRibbonMenu() As RibbonMenu
            Return New RibbonMenu
        End Function

        Public Function CreateRibbonDropDownItem() As RibbonDropDownItem
            Return New RibbonDropDownItem
        End Function
    End Class

    ''' <summary>A ribbon, as its designer file builds it.</summary>
    Public Class RibbonBase
        Inherits Component

        Public Event Load As RibbonUIEventHandler

        Public Sub New(factory As RibbonFactory)
            Me.Factory = factory
            factory.Ribbons.Add(Me)
        End Sub

        Public ReadOnly Property Factory As RibbonFactory
        Public Property Name As String
        Public Property RibbonType As String
        Public ReadOnly Property Tabs As New List(Of RibbonTab)

        Public Sub SuspendLayout()
        End Sub

        Public Sub ResumeLayout(performLayout As Boolean)
        End Sub

        ''' <summary>Office: the ribbon has loaded.</summary>
        Public Sub PerformLoad()
            RaiseEvent Load(Me, New RibbonUIEventArgs)
        End Sub
    End Class

    ''' <summary>The add-in's ribbons (Globals.Ribbons); the designer adds one property per ribbon.</summary>
    Public Class RibbonCollectionBase
        Private ReadOnly m_Factory As RibbonFactory

        Protected Sub New(factory As RibbonFactory)
            m_Factory = factory
        End Sub

        Protected Function GetRibbon(Of T As RibbonBase)() As T
            Return m_Factory.Ribbons.OfType(Of T).FirstOrDefault()
        End Function
    End Class

    ''' <summary>What every ribbon part has: its text, image, state and click.</summary>
    Public Class RibbonControl
        Public Event Click As RibbonControlEventHandler

        Public Property Name As String
        Public Property Label As String
        Public Property Image As System.Drawing.Image
        Public Property ShowImage As Boolean
        Public Property ControlSize As RibbonControlSize
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True

        Public Sub SuspendLayout()
        End Sub

        Public Sub ResumeLayout(performLayout As Boolean)
        End Sub

        Public Sub PerformLayout()
        End Sub

        ''' <summary>A user's click.</summary>
        Public Overridable Sub PerformClick()
            RaiseEvent Click(Me, New RibbonControlEventArgs(Me))
        End Sub
    End Class

    Public Class RibbonTab
        Inherits RibbonControl
        Public ReadOnly Property Groups As New List(Of RibbonGroup)
    End Class

    Public Class RibbonGroup
        Inherits RibbonControl
        Public ReadOnly Property Items As New List(Of RibbonControl)
    End Class

    Public Class RibbonButton
        Inherits RibbonControl
    End Class

    Public Class RibbonSplitButton
        Inherits RibbonControl
        Public ReadOnly Property Items As New List(Of RibbonControl)
    End Class

    Public Class RibbonMenu
        Inherits RibbonControl
        Public ReadOnly Property Items As New List(Of RibbonControl)
    End Class

    ''' <summary>What the toggle button and the check box share (the stand-in's own base class).</summary>
    Public MustInherit Class RibbonCheckable
        Inherits RibbonControl
        Public Property Checked As Boolean

        ''' <summary>A click turns the toggle over before its handlers run.</summary>
        Public Overrides Sub PerformClick()
            Checked = Not Checked
            MyBase.PerformClick()
        End Sub
    End Class

    Public Class RibbonToggleButton
        Inherits RibbonCheckable
    End Class

    Public Class RibbonCheckBox
        Inherits RibbonCheckable
    End Class

    Public Class RibbonDropDownItem
        Public Property Label As String
        Public Property Image As System.Drawing.Image
    End Class

    Public Class RibbonGallery
        Inherits RibbonControl
        Public Property ColumnCount As Integer
        Public Property ItemImageSize As System.Drawing.Size
        Public ReadOnly Property Items As New List(Of RibbonDropDownItem)
        Public Property SelectedItemIndex As Integer = -1

        ''' <summary>A user picks the item at index.</summary>
        Public Overloads Sub PerformClick(index As Integer)
            SelectedItemIndex = index
            PerformClick()
        End Sub
    End Class

End Namespace
