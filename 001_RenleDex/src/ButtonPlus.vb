' A Button that shows a balloon tip while hovered and can display an icon glyph as its content.
' Mouse enter shows the tip through BalloonTipAdorners only when BalloonTipMessage is non-empty,
' and mouse leave hides it. XOffset is fetched from the same helper on each read. Setting IconCode
' puts the value in Content and switches the font to the IconFont resource.
Imports RenleDex.BalloonTipAdorning
Imports System.ComponentModel

Public Class ButtonPlus
    Inherits Button
    Implements INotifyPropertyChanged

    Public Shared ReadOnly _BalloonTipMessage As DependencyProperty = DependencyProperty.Register("BalloonTipMessage", GetType(String), GetType(ButtonPlus))
    Public Shared ReadOnly _BalloonTipMaxWidth As DependencyProperty = DependencyProperty.Register("BalloonTipMaxWidth", GetType(Double), GetType(ButtonPlus))
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Signals only XOffset, which is computed on every read, so bindings fetch it again.
    ''' </summary>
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
    ''' <summary>
    ''' A glyph code point of the icon font; setting it shows the glyph as the button's content.
    ''' </summary>
    Public Shared ReadOnly _IconCode As DependencyProperty = DependencyProperty.Register("IconCode", GetType(String), GetType(ButtonPlus), New PropertyMetadata(Nothing, AddressOf IconCodeChanged))
    Public Property IconCode As String
        Get
            Return GetValue(_IconCode)
        End Get
        Set(value As String)
            SetValue(_IconCode, value)
        End Set
    End Property
    ''' <summary>
    ''' Runs on every change, including a change to Nothing, which empties Content; the resource
    ''' reference lets the font follow later changes to IconFont.
    ''' </summary>
    Private Shared Sub IconCodeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim b As ButtonPlus = DirectCast(d, ButtonPlus)
        b.Content = e.NewValue
        b.SetResourceReference(FontFamilyProperty, "IconFont")
    End Sub
    Public Sub New()
    End Sub
        ''' <summary>
        ''' VB compares Nothing as an empty string, so null and empty messages both keep the tip
        ''' hidden.
        ''' </summary>
        Private Sub ButtonPlus_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
            If Me.BalloonTipMessage <> Nothing Then
                BalloonTipAdorners.SetIsVisible(DirectCast(sender, UIElement), True)
            End If
        End Sub
        ''' <summary>
        ''' Hides unconditionally, even if the message was cleared while the tip was showing.
        ''' </summary>
        Private Sub ButtonPlus_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
            BalloonTipAdorners.SetIsVisible(DirectCast(sender, UIElement), False)
        End Sub
End Class
