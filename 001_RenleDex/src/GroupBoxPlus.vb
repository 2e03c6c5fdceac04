''' <summary>
''' A GroupBox carrying a HeaderVisibility dependency property; the class itself only stores the
''' value and acts on it nowhere.
''' </summary>
Public Class GroupBoxPlus
    Inherits GroupBox

    Public Shared ReadOnly _HeaderVisibility As DependencyProperty = DependencyProperty.Register("HeaderVisibility", GetType(Visibility), GetType(GroupBoxPlus))


    Public Sub New()
    End Sub

    Public Property HeaderVisibility As Visibility
        Get
            Return GetValue(_HeaderVisibility)
        End Get
        Set(value As Visibility)
            SetValue(_HeaderVisibility, value)
        End Set
    End Property


End Class
