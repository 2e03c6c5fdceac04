' Event data that carries a Name string. Only code in the same assembly can create instances, but
' any caller can reassign Name.
Imports System

Public NotInheritable Class WorkbookClosedEventArgs
    Inherits EventArgs
    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Friend Sub New(ByVal name As String)
        Me.Name = name
    End Sub
End Class
