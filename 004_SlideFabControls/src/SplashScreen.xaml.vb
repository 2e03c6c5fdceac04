' Shows a localized splash window that displays a version string and offers three buttons: enter a
' license, close, or open a trial page. The license button opens a modal LicenseSetupWindow whose
' activate and deactivate functions call the license validation object passed to the constructor.
' The constructor rejects a null license object.
Imports AutocompleteMenuNS
Imports RenleDex
Imports System.Windows

Public Class SplashScreen

    Inherits RenleDex.WindowLocalizable

    Private _licenseValidation As SlideFabLogic.LicenseValidation
    Public Shared ReadOnly _Version As DependencyProperty = DependencyProperty.Register("Version", GetType(String), GetType(SplashScreen))

    ''' <summary>
    ''' A dependency property, so a version set after construction still reaches the binding.
    ''' </summary>
    Public Property Version As String
        Get
            Return GetValue(_Version)
        End Get
        Set(value As String)
            SetValue(_Version, value)
        End Set
    End Property


    Public Sub New(locale As String, licenseValidation As SlideFabLogic.LicenseValidation)
        MyBase.New(locale)

        ' This call is required by the designer.
        InitializeComponent()

        If IsNothing(licenseValidation) Then
            ' Checked after InitializeComponent, so the window is built before the null argument
            ' is rejected.
            Throw New NullReferenceException("licenseValidation")
        End If
        _licenseValidation = licenseValidation

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me

    End Sub

    Private Sub BEnterLicense_Click(sender As Object, e As RoutedEventArgs)
        Dim licenseEntry = New LicenseSetupWindow(Locale, False)

        ' The deactivate function forwards both the key and the quiet flag, while the activate
        ' function accepts the flag but passes only the key.
        licenseEntry.DeActivateLicenseFunction = Function(key As String, quiet As Boolean) _licenseValidation.DeactivateLicense(key, quiet)
        licenseEntry.ActivateLicenseFunction = Function(key As String, quiet As Boolean) _licenseValidation.ActivateLicense(key)
        ' ShowDialog blocks this handler until the license window closes.
        licenseEntry.ShowDialog()
    End Sub

    Private Sub BClose_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub BGetFreeTrial_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the address through the shell's default handler, and any exception from starting
        ' the process is caught and discarded.
        Try
            Process.Start("https://vendor.example/buy/?utm_source=app2&utm_medium=splash_screen")
        Catch ex As Exception

        End Try

    End Sub
End Class
