' An Image that can redraw its Source after passing black and TargetColor to ImageFunctionality's
' colour replacement, and that shows a balloon tip while hovered as the other Plus controls do.
' OnRender builds the recoloured image once and keeps it in m_BitmapImage. OnPropertyChanged drops
' that cache when Source or TargetColor changes, so the next render rebuilds it. Without both a
' Source and a TargetColor, the base Image renders unchanged.
Imports RenleDex.BalloonTipAdorning
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports GarveVio
Imports System.Windows.Media.Imaging

Public Class ImagePlus
    Inherits System.Windows.Controls.Image
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Cached recoloured image; Nothing means OnRender must rebuild it before drawing.
    ''' </summary>
    Private m_BitmapImage As BitmapImage
    Public Shared ReadOnly _BalloonTipMessage As DependencyProperty = DependencyProperty.Register("BalloonTipMessage", GetType(String), GetType(ImagePlus))
    Public Shared ReadOnly _BalloonTipMaxWidth As DependencyProperty = DependencyProperty.Register("BalloonTipMaxWidth", GetType(Double), GetType(ImagePlus))
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Friend Sub RaisePropertyChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(XOffset)))
    End Sub
    Public ReadOnly Property XOffset As Double
        Get
            Return BalloonTipAdorners.GetAdornerXOffsetToAdornedElement(Me)
        End Get
    End Property
    Public Property BalloonTipMessage As String
        Get
            Return GetValue(_BalloonTipMessage)
        End Get
        Set(value As String)
            SetValue(_BalloonTipMessage, value)
        End Set
    End Property
    Public Property BalloonTipMaxWidth As Double
        Get
            Return GetValue(_BalloonTipMaxWidth)
        End Get
        Set(value As Double)
            SetValue(_BalloonTipMaxWidth, value)
        End Set
    End Property
    Public Sub New()
    End Sub

    Private Sub ImagePlus_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
        ' Nothing compares equal to an empty string in VB, so an empty message shows no tip.
        If Me.BalloonTipMessage <> Nothing Then
            BalloonTipAdorners.SetIsVisible(DirectCast(sender, UIElement), True)
        End If
    End Sub

    Private Sub ImagePlus_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
        BalloonTipAdorners.SetIsVisible(DirectCast(sender, UIElement), False)
    End Sub

    Public Shared ReadOnly _TargetColor As DependencyProperty = DependencyProperty.Register("TargetColor", GetType(Media.SolidColorBrush), GetType(ImagePlus))
    Public Property TargetColor As Media.SolidColorBrush
        Get
            Return GetValue(_TargetColor)
        End Get
        Set(value As Media.SolidColorBrush)
            SetValue(_TargetColor, value)
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        ' Clearing the cache makes the next render rebuild the bitmap with the new colour or source.
        If e.Property Is _TargetColor OrElse e.Property Is SourceProperty Then
            Me.m_BitmapImage = Nothing
            ' Only TargetColor needs an explicit invalidate: it was registered with no render
            ' metadata, while Image's own Source property already triggers a re-render.
            If e.Property Is _TargetColor Then Me.InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnRender(dc As Windows.Media.DrawingContext)

        ' Either value missing falls back to plain Image rendering.
        If IsNothing(Me.Source) OrElse IsNothing(Me.TargetColor) Then
            MyBase.OnRender(dc)
            Return
        End If

        Dim converter As New ImageToImageSourceConverter()

        ' Rebuilds only after the cache was cleared, so renders at new sizes reuse the same image.
        If IsNothing(Me.m_BitmapImage) Then
            Using BMPstream As New WrappingStream(New MemoryStream)
                Dim bitmapImage As Drawing.Image
                Using ms As MemoryStream = BMPstream.WrappedStream
                    ' Round-trips the WPF Source through PNG bytes so it can be opened as a
                    ' System.Drawing bitmap for the colour work.
                    Dim encoder As BitmapEncoder = New PngBitmapEncoder()
                    encoder.Frames.Add(BitmapFrame.Create(Me.Source))
                    encoder.Save(ms)
                    bitmapImage = New Drawing.Bitmap(ms)
                    Dim loadedImage As Drawing.Image = bitmapImage

                    ' Black is passed as the colour to replace, and the TargetColor brush's A, R,
                    ' G and B are copied into a GDI+ colour as its replacement; the bitmap's
                    ' listed colours and 255 are passed along with them.
                    bitmapImage = ImageFunctionality.ReplaceColors(bitmapImage, ImageFunctionality.PrepareColorReplacement(System.Drawing.Color.Black, Drawing.Color.FromArgb(Me.TargetColor.Color.A, Me.TargetColor.Color.R, Me.TargetColor.Color.G, Me.TargetColor.Color.B), ImageFunctionality.ListColors(bitmapImage), 255))
                    ' ReplaceColors may return the same object, so the loaded bitmap is disposed
                    ' here only when a new image came back; the result is disposed after
                    ' conversion.
                    If Not ReferenceEquals(loadedImage, bitmapImage) Then loadedImage.Dispose()
                End Using
                m_BitmapImage = converter.Convert(bitmapImage, Nothing, Nothing, Nothing)
                bitmapImage.Dispose()

            End Using

        End If
        ' Draws into the arranged size.
        dc.DrawImage(Me.m_BitmapImage, New Windows.Rect(Me.RenderSize))
    End Sub
End Class
