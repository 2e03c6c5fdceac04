Namespace BalloonTipAdorning

    ''' <summary>
    ''' Attached IsVisible shows or hides a balloon below an element, in its adorner layer. The text is
    ''' the element's BalloonTipMessage (the *Plus controls) or else the attached BalloonTip.
    ''' </summary>
    Public Class BalloonTipAdorners

        ''' <summary>
        ''' IsVisible defaults to False, and its callback runs only when the value actually changes,
        ''' so setting True twice adds one balloon.
        ''' </summary>
        Public Shared ReadOnly IsVisibleProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsVisible", GetType(Boolean), GetType(BalloonTipAdorners), New PropertyMetadata(False, AddressOf IsVisibleChanged))
        ''' <summary>
        ''' The constructor reads BalloonTip once, when the balloon is built, so changing it while a
        ''' balloon is shown does not update that balloon's text.
        ''' </summary>
        Public Shared ReadOnly BalloonTipProperty As DependencyProperty = DependencyProperty.RegisterAttached("BalloonTip", GetType(String), GetType(BalloonTipAdorners))

        Public Shared Function GetIsVisible(element As DependencyObject) As Boolean
            Return element.GetValue(IsVisibleProperty)
        End Function
        Public Shared Sub SetIsVisible(element As DependencyObject, value As Boolean)
            element.SetValue(IsVisibleProperty, value)
        End Sub
        Public Shared Function GetBalloonTip(element As DependencyObject) As String
            Return element.GetValue(BalloonTipProperty)
        End Function
        Public Shared Sub SetBalloonTip(element As DependencyObject, value As String)
            element.SetValue(BalloonTipProperty, value)
        End Sub

        ''' <summary>
        ''' How far the shown balloon is shifted left of the element to stay inside the layer; 0
        ''' while none is shown.
        ''' </summary>
        Public Shared Function GetAdornerXOffsetToAdornedElement(element As UIElement) As Double
            Dim adorner As BalloonTipAdorner = FindAdorner(element)
            ' Gives 0 when there is no layer or no balloon. XOffset is set only in
            ' ArrangeOverride, so a balloon that has not been arranged yet also gives 0.
            Return If(adorner Is Nothing, 0, adorner.XOffset)
        End Function

        Private Shared Function FindAdorner(element As UIElement) As BalloonTipAdorner
            Dim layer As AdornerLayer = AdornerLayer.GetAdornerLayer(element)
            ' GetAdorners returns Nothing for an element without adorners, so it is checked before
            ' OfType is called on it.
            If layer Is Nothing OrElse layer.GetAdorners(element) Is Nothing Then Return Nothing
            Return layer.GetAdorners(element).OfType(Of BalloonTipAdorner).FirstOrDefault()
        End Function

        Private Shared Sub IsVisibleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim element As UIElement = TryCast(d, UIElement)
            ' A non-UIElement, or an element with no adorner layer yet, gets no balloon. The value
            ' stays set and nothing retries, so the balloon appears only after IsVisible changes
            ' again.
            Dim layer As AdornerLayer = If(element Is Nothing, Nothing, AdornerLayer.GetAdornerLayer(element))
            If layer Is Nothing Then Return
            Dim shown As BalloonTipAdorner = FindAdorner(element)
            ' The old balloon is removed before any new one is added, which keeps at most one
            ' balloon per element.
            If shown IsNot Nothing Then layer.Remove(shown)
            If CBool(e.NewValue) Then layer.Add(New BalloonTipAdorner(element))
        End Sub
    End Class

    ''' <summary>
    ''' The balloon: a bordered, wrapping text below the adorned element.
    ''' </summary>
    Friend Class BalloonTipAdorner
        Inherits Adorner

        Private ReadOnly m_border As Border
        Friend Property XOffset As Double

        Public Sub New(element As UIElement)
            MyBase.New(element)
            ' The balloon ignores hit tests, so clicks over it reach whatever lies beneath.
            IsHitTestVisible = False
            Dim message As String = BalloonTipAdorners.GetBalloonTip(element)
            ' A maxWidth of 0 means no width was given; elements that are not *Plus controls keep
            ' this value.
            Dim maxWidth As Double = 0
            If TypeOf element Is ButtonPlus Then
                ' The *Plus control's message wins whenever it is not Nothing, even when it is an
                ' empty string; only Nothing falls back to the attached BalloonTip.
                message = If(DirectCast(element, ButtonPlus).BalloonTipMessage, message) : maxWidth = DirectCast(element, ButtonPlus).BalloonTipMaxWidth
            ElseIf TypeOf element Is TextBlockPlus Then
                message = If(DirectCast(element, TextBlockPlus).BalloonTipMessage, message) : maxWidth = DirectCast(element, TextBlockPlus).BalloonTipMaxWidth
            ElseIf TypeOf element Is LabelPlus Then
                message = If(DirectCast(element, LabelPlus).BalloonTipMessage, message) : maxWidth = DirectCast(element, LabelPlus).BalloonTipMaxWidth
            ElseIf TypeOf element Is ImagePlus Then
                message = If(DirectCast(element, ImagePlus).BalloonTipMessage, message) : maxWidth = DirectCast(element, ImagePlus).BalloonTipMaxWidth
            End If
            m_border = New Border With {.Background = SystemColors.InfoBrush, .BorderBrush = SystemColors.ActiveBorderBrush, .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(3), .Padding = New Thickness(4, 2, 4, 2),
                .Child = New TextBlock With {.Text = message, .TextWrapping = TextWrapping.Wrap, .Foreground = SystemColors.InfoTextBrush, .MaxWidth = If(maxWidth > 0, maxWidth, 250)}}
            AddVisualChild(m_border)
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property
        Protected Overrides Function GetVisualChild(index As Integer) As Media.Visual
            Return m_border
        End Function
        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            ' The border is measured with unbounded space, so the layer's size never limits it;
            ' only the TextBlock's MaxWidth makes the text wrap.
            m_border.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Return m_border.DesiredSize
        End Function

        ''' <summary>
        ''' The balloon starts at the element's left edge and moves left as far as it would run past
        ''' the layer's right edge; the *Plus element is told so its XOffset binding refreshes.
        ''' </summary>
        Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
            ' The adorner's visual parent is the adorner layer, and its width is the right edge
            ' the balloon must stay inside.
            Dim layer As UIElement = TryCast(Media.VisualTreeHelper.GetParent(Me), UIElement)
            Dim left As Double = 0
            If layer IsNot Nothing Then left = AdornedElement.TranslatePoint(New Point(0, 0), layer).X
            ' Example: left 300, balloon 250 wide, layer 500 wide gives overflow 300+250-500=50,
            ' Min(300,50)=50, Max(0,50)=50, so the balloon shifts 50 left. With left 100 and a
            ' 700-wide balloon, Min caps the shift at 100, which pins the balloon to the layer's
            ' left edge. Negative overflow gives 0.
            XOffset = If(layer Is Nothing, 0, Math.Max(0, Math.Min(left, left + m_border.DesiredSize.Width - layer.RenderSize.Width)))
            ' Adorner coordinates start at the element's top-left, so the balloon sits 2 units
            ' below the element's bottom, shifted left by XOffset.
            m_border.Arrange(New Rect(New Point(-XOffset, AdornedElement.RenderSize.Height + 2), m_border.DesiredSize))
            ' Each *Plus element is notified after XOffset is set, so its bindings read the new
            ' value.
            If TypeOf AdornedElement Is ButtonPlus Then DirectCast(AdornedElement, ButtonPlus).RaisePropertyChanged()
            If TypeOf AdornedElement Is TextBlockPlus Then DirectCast(AdornedElement, TextBlockPlus).RaisePropertyChanged()
            If TypeOf AdornedElement Is LabelPlus Then DirectCast(AdornedElement, LabelPlus).RaisePropertyChanged()
            If TypeOf AdornedElement Is ImagePlus Then DirectCast(AdornedElement, ImagePlus).RaisePropertyChanged()
            Return finalSize
        End Function
    End Class

End Namespace
