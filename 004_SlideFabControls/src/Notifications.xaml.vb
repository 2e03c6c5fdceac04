Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows
Imports SlideFabLogic

Public Class Notifications
    Implements INotifyPropertyChanged

    Public Shared ReadOnly _LicenseValidation As DependencyProperty = DependencyProperty.Register("LicenseValidation", GetType(LicenseValidation), GetType(Notifications))

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property LicenseValidation As LicenseValidation
        Get
            Return GetValue(_LicenseValidation)
        End Get
        Set(value As LicenseValidation)
            SetValue(_LicenseValidation, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LicenseValidation"))
        End Set
    End Property

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The host sets this shared callback, and it is used by every Notifications instance. While it
    ''' is unset, the licence links do nothing.
    ''' </summary>
    Public Shared Property LicenseSetupWindowCallback As Action

    Private Sub ShowLicense_Click(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not IsNothing(LicenseSetupWindowCallback) Then
            LicenseSetupWindowCallback.Invoke
        End If
    End Sub

    Private Sub OpenSlideFabBuyInternetPage(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' If the browser cannot be started, the error is ignored and the click has no effect.
        Try
            System.Diagnostics.Process.Start("https://shop.example/buy/?utm_source=app2&utm_medium=notification")
        Catch ex As Exception
        End Try
    End Sub

End Class
