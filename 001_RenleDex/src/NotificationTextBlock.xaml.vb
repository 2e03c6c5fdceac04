' A user control that shows a caption with an optional status picture and forwards its button
' click as a mouse event. The constructor sets DataContext to Me, so bindings without their own
' source resolve against the control itself. Setting Status raises change notifications for both
' Status and PurposeBitmapImageSource, which is what refreshes the picture. PurposeVisibility
' depends on PurposeIconCode, and nothing raises a notification for either of them.
Imports System.Windows.Controls
Imports System.Windows.Threading
Partial Public Class NotificationTextBlock
    Inherits UserControl
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Event OnClick As System.Windows.Input.MouseButtonEventHandler

#Region "Properties"
    Public Property PurposeIconCode As String
    Public Shared ReadOnly _PurposeCaption As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("PurposeCaption", GetType(System.String), GetType(NotificationTextBlock))
    Public Property PurposeCaption As String
        Get
            Return GetValue(_PurposeCaption)
        End Get
        Set(value As String)
            SetValue(_PurposeCaption, value)
            ' This runs only when the property is set through this wrapper; WPF bindings and
            ' styles call SetValue directly and skip this event.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(PurposeCaption)))
        End Set
    End Property
    Public ReadOnly Property PurposeVisibility As System.Windows.Visibility
        Get
            ' Any PurposeIconCode that is not Nothing makes the icon area visible.
            If IsNothing(PurposeIconCode) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property
#Region "Status"
    Public Enum StatusItem
        None = 0
        OK = 1
        Notice = 2
        Warn = -1
        Err = -2
    End Enum
    Public Shared ReadOnly _Status As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("Status", GetType(StatusItem), GetType(NotificationTextBlock))
    Public Property Status As StatusItem
        Get
            Return GetValue(_Status)
        End Get
        Set(value As StatusItem)
            SetValue(_Status, value)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(Status)))
            ' The picture is computed from Status, so it has to be announced again here or bound
            ' images keep the old one.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("PurposeBitmapImageSource"))
        End Set
    End Property
    ''' <summary>
    ''' The picture of the current Status beside the caption, Nothing for None and Notice. The
    ''' pictures are blank placeholders (My.Resources).
    ''' </summary>
    Public ReadOnly Property PurposeBitmapImageSource As System.Windows.Media.Imaging.BitmapImage
        Get
            Select Case Status
                Case StatusItem.OK : Return GarveVio.ImageFunctionality.ConvertBitmapToBitmapImage(My.Resources.check)
                Case StatusItem.Warn : Return GarveVio.ImageFunctionality.ConvertBitmapToBitmapImage(My.Resources.exclamation_triangle)
                Case StatusItem.Err : Return GarveVio.ImageFunctionality.ConvertBitmapToBitmapImage(My.Resources.bolt)
                ' None and Notice end up here, so neither shows a picture.
                Case Else : Return Nothing
            End Select
        End Get
    End Property
#End Region
#End Region
    Sub New()
        InitializeComponent()
        ' Assigning through the property raises both notifications during construction.
        Status = StatusItem.None
        Me.DataContext = Me
    End Sub

    Private Sub Button_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' The routed click is passed on as a left-button MouseButtonEventArgs with timestamp 0,
        ' keeping the original sender.
        RaiseEvent OnClick(sender, New System.Windows.Input.MouseButtonEventArgs(System.Windows.Input.Mouse.PrimaryDevice, 0, System.Windows.Input.MouseButton.Left))

    End Sub
End Class
