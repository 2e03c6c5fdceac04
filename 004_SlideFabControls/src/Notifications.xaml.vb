' A control that shows licence notices, plus a converter that decides which notice is visible.
' Setting LicenseValidation raises change events for itself and for the derived HasNotifications,
' so bindings to both update together. The licence link runs a shared callback supplied by the
' host, and the buy link opens a web page in the default browser. The converter turns a licence
' validation and a list of state names into Visible or Collapsed.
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
            ' HasNotifications has no storage of its own and is read from LicenseValidation, so
            ' its change has to be announced here.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasNotifications"))
        End Set
    End Property

    ''' <summary>
    ''' True while no valid licence is known, so the hosts open their notification area.
    ''' </summary>
    Public ReadOnly Property HasNotifications As Boolean
        Get
            Return IsNothing(LicenseValidation) OrElse LicenseValidation.LicenseValidatedInternal.ResultType <> Licensee.LicenseActionResultType.Valid
        End Get
    End Property

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Shared by every instance; a host sets it once to open its licence setup window, and clicks
    ''' do nothing while it is unset.
    ''' </summary>
    Public Shared Property LicenseSetupWindowCallback As Action

    Private Sub ShowLicense_Click(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not IsNothing(LicenseSetupWindowCallback) Then
            LicenseSetupWindowCallback.Invoke
        End If
    End Sub

    Private Sub OpenSlideFabBuyInternetPage(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Any failure to start the browser is caught and ignored, so the click then has no visible
        ' effect.
        Try
            System.Diagnostics.Process.Start("https://shop.example/buy/?utm_source=app2&utm_medium=notification")
        Catch ex As Exception
        End Try
    End Sub

End Class

''' <summary>
''' Shows a notification while the licence state (the result type of the last licence action)
''' is one of the names the parameter lists, comma-separated.
''' </summary>
Public Class LicenseStateToVisibilityConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim validation = TryCast(value, LicenseValidation)
        ' A missing validation or a missing result always hides the element.
        If IsNothing(validation) OrElse IsNothing(validation.LicenseValidatedInternal) Then Return Visibility.Collapsed
        ' Parts are compared exactly as written with the enum member name, so names must have no
        ' spaces around the commas; a parameter of Valid shows the element only while the result
        ' type is Valid.
        Dim states = CStr(parameter).Split(","c)
        Return If(states.Contains(validation.LicenseValidatedInternal.ResultType.ToString), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Only one-way bindings are supported; writing a value back throws.
        Throw New NotSupportedException()
    End Function
End Class
