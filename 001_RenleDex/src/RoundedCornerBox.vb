' A content control that takes its default look from the theme dictionary in this assembly, as the
' ThemeInfo attribute declares. The style is keyed to the control's own type. It adds a
' CornerRadius dependency property for that template to use.
Imports System.Windows
Imports System.Windows.Controls

<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>

Public Class RoundedCornerBox
    Inherits ContentControlLocalizable

    Shared Sub New()
        ' Without this override the control would keep the inherited style key and never pick up
        ' its own style from Generic.xaml.
        FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(RoundedCornerBox), New FrameworkPropertyMetadata(GetType(RoundedCornerBox)))
    End Sub

    Public Shared ReadOnly _CornerRadius As DependencyProperty = DependencyProperty.Register("CornerRadius", GetType(CornerRadius), GetType(RoundedCornerBox))
    ''' <summary>
    ''' The corner radius of the border in the default template (Themes/Generic.xaml).
    ''' </summary>
    Public Property CornerRadius As CornerRadius
        Get
            Return GetValue(_CornerRadius)
        End Get
        Set(value As CornerRadius)
            SetValue(_CornerRadius, value)
        End Set
    End Property
End Class
