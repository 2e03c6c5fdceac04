''' <summary>
''' Preflight shape record that adds a FileExists flag to the base checks.
''' </summary>
Public Class PF_Shape_Filename
    Inherits PF_Shape

#Region "Fields"

    Public Property FileExists As Boolean

#End Region

    Public Sub New(slide As PF_Slide, ShapeID As Integer)
        MyBase.New(slide, ShapeID)
    End Sub

End Class
