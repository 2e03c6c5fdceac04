''' <summary>
''' One template slide's preflight result in one variant: its loop count and iterator cell, and one
''' PF_Slide per loop pass. A slide without a loop is a loop of one.
''' </summary>
Public Class PF_SlideLoop

    Public Property Presentation As PF_Presentation
    Public Property SlideID As Integer

    ''' <summary>
    ''' The loop count cell's text as read, so a count that is no number can be shown.
    ''' </summary>
    Public Property LoopCount As String
    Public Property LoopValueAddressA1 As String
    Public Property PFSlides As New List(Of PF_Slide)

    Public Sub New(presentation As PF_Presentation, slideID As Integer)
        Me.Presentation = presentation
        Me.SlideID = slideID
    End Sub

    ''' <summary>
    ''' Make deletes a looped slide whose count is not a positive number.
    ''' </summary>
    Public ReadOnly Property ErrorLoopCountNotNumeric As Boolean
        Get
            Return Not (IsNumeric(LoopCount) AndAlso CDbl(LoopCount) > 0)
        End Get
    End Property

    Public ReadOnly Property HasError As Boolean
        Get
            Return ErrorLoopCountNotNumeric OrElse Not IsNothing(PFSlides.FirstOrDefault(Function(sl) sl.HasError))
        End Get
    End Property

    Public ReadOnly Property GetErrorString As List(Of String)
        Get
            Return PFSlides.SelectMany(Function(sl) sl.GetErrorString).Distinct.ToList
        End Get
    End Property

End Class
