Imports System.Windows
Imports System.Windows.Controls

Public Class RoundedCornerBox
    Inherits ContentControlLocalizable

    ''' <summary>
    ''' The control looks up its default style under its own type rather than the base type's.
    ''' </summary>
    Shared Sub New()
        FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(RoundedCornerBox), New FrameworkPropertyMetadata(GetType(RoundedCornerBox)))
    End Sub
End Class
