' Shows a WPF window where a license key is entered and then activated or deactivated through
' delegates supplied by the caller. The outcome appears as a localized message and a status value,
' which the window binds against itself. On load the window reads the stored key from
' ProjectSettings. If activation consent was recorded earlier, it tries activation at once and
' closes on success when asked to. Both button handlers record consent, save settings and call the
' matching server routine, and a dirty flag set by text edits and cleared by server attempts
' decides whether closing prompts to save a new key.
Imports System.Windows
Imports SlideFabLogic.Licensee
Imports SlideFabLogic

Public Class LicenseSetupWindow
    Inherits RenleDex.WindowLocalizable
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Both delegate properties use this signature, and every call here passes quiet as False. They
    ''' are invoked directly, so they must be assigned before a button is clicked or before the
    ''' window loads with consent stored.
    ''' </summary>
    Public Delegate Function LicenseFunction(ByVal licenseKey As String, ByVal quiet As Boolean) As LicenseActionResult

    ''' <summary>
    ''' These are the backing stores for the wrappers below. The wrappers also raise
    ''' PropertyChanged, so bindings see changes made through either path.
    ''' </summary>
    Public Shared ReadOnly _LicenseKey As DependencyProperty =
      DependencyProperty.Register("LicenseKey", GetType(String), GetType(LicenseSetupWindow))

    Public Shared ReadOnly _ActivationResultMessage As DependencyProperty =
      DependencyProperty.Register("ActivationResultMessage", GetType(String), GetType(LicenseSetupWindow))

    Public Shared ReadOnly _ActivationResultStatus As DependencyProperty =
      DependencyProperty.Register("ActivationResultStatus", GetType(RenleDex.TextBoxFancy.StatusItem), GetType(LicenseSetupWindow))

    Public Property ActivateLicenseFunction As LicenseFunction

    Public Property DeActivateLicenseFunction As LicenseFunction

    Sub New(ByVal locale As String, Optional ByVal hideWhenValidated As Boolean = False)
        MyBase.New(locale)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_LicenseKeyChanged = False
        Me.m_hideWhenValidated = hideWhenValidated
        ' The window is its own DataContext, so the XAML bindings resolve against its LicenseKey,
        ' ActivationResultMessage and ActivationResultStatus.
        Me.DataContext = Me
    End Sub

    Property LicenseKey As String
        Set(value As String)
            Me.SetValue(_LicenseKey, value)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LicenseKey"))
        End Set
        Get
            Dim ret As String = CType(Me.GetValue(_LicenseKey), String)
            Return ret
        End Get
    End Property

    Property ActivationResultMessage As String
        Set(value As String)
            Me.SetValue(_ActivationResultMessage, value)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ActivationResultMessage"))
        End Set
        Get
            Dim ret As String = CType(Me.GetValue(_ActivationResultMessage), String)
            Return ret
        End Get
    End Property

    Property ActivationResultStatus As RenleDex.TextBoxFancy.StatusItem
        Set(value As RenleDex.TextBoxFancy.StatusItem)
            Me.SetValue(_ActivationResultStatus, value)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ActivationResultStatus"))
        End Set
        Get
            Dim ret As RenleDex.TextBoxFancy.StatusItem = CType(Me.GetValue(_ActivationResultStatus), RenleDex.TextBoxFancy.StatusItem)
            Return ret
        End Get
    End Property


    Private Sub DeactivateLicense_Click(sender As Object, e As RoutedEventArgs)
        My.Settings.ConsentToActivation = True
        My.Settings.Save()
        ' In VB, comparing a String to Nothing with <> treats Nothing and "" alike, so this
        ' rejects null, empty and whitespace-only keys. For example, "   " trims to "" and shows
        ' the no-key message.
        If LicenseKey <> Nothing AndAlso LicenseKey.Trim() <> Nothing Then
            DeActivateLicenseAtServer()
        Else
            MsgBox(TryFindResource("LicenseSetupNoKeyProvided"))
        End If
    End Sub

    Private Sub DeActivateLicenseAtServer()
        If IsNothing(LicenseKey) = False Then
            ' Deactivation sends the key untrimmed, unlike activation. Missing is treated as
            ' success: the key is cleared both here and in ProjectSettings. Result types not
            ' listed leave the message and status as they were, and NoInternetConnection keeps the
            ' dirty flag set.
            Select Case DeActivateLicenseFunction(LicenseKey, False).ResultType
                Case LicenseActionResultType.NoInternetConnection
                    ActivationResultMessage = TryFindResource("LicenseSetupNoInternetConnection")
                    ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Invalid
                Case LicenseActionResultType.Failed
                    ActivationResultMessage = TryFindResource("LicenseSetupDeActivationFailed")
                    ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.NotSet
                    m_LicenseKeyChanged = False
                Case LicenseActionResultType.Missing
                    LicenseKey = Nothing
                    ProjectSettings.LicenseKey = Nothing
                    ActivationResultMessage = TryFindResource("LicenseSetupDeActivationOK")
                    ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Valid
                    m_LicenseKeyChanged = False
            End Select
        Else
            ActivationResultMessage = Nothing
            ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Unknown
        End If
    End Sub

    ''' <summary>
    ''' m_OldLicenseKey holds the key read at load so Closing can compare against it.
    ''' m_LicenseKeyChanged marks edits made since the last activation attempt or successful
    ''' deactivation.
    ''' </summary>
    Private m_hideWhenValidated As Boolean
    Private m_OldLicenseKey As String
    Private m_LicenseKeyChanged As Boolean

    Private Sub ActivateLicense_Click(sender As Object, e As RoutedEventArgs)
        My.Settings.ConsentToActivation = True
        My.Settings.Save()
        If LicenseKey <> Nothing AndAlso LicenseKey.Trim() <> Nothing Then
            ActivateLicenseAtServer()
        Else
            MsgBox(TryFindResource("LicenseSetupNoKeyProvided"))
        End If
    End Sub

    ''' <summary>
    ''' The key is checked again here because Loaded calls this routine directly. The trimmed key is
    ''' saved to ProjectSettings before the server answers, so a rejected key also stays stored. The
    ''' dirty flag is cleared so closing will not prompt for it.
    ''' </summary>
    Private Sub ActivateLicenseAtServer()
        If LicenseKey <> Nothing AndAlso LicenseKey.Trim() <> Nothing Then
            ProjectSettings.LicenseKey = LicenseKey.Trim()
            m_LicenseKeyChanged = False
            Dim licEnsee = ActivateLicenseFunction(LicenseKey.Trim(), False)
            Select Case licEnsee.ResultType
                Case LicenseActionResultType.Valid
                    ' Valid and Expired append the result's Message. For Expired the text becomes
                    ' the resource, a space, the message, then a period.
                    ActivationResultMessage = CStr(TryFindResource("LicenseSetupKeyValidMessage")) & " " & licEnsee.Message
                    ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Valid
                Case LicenseActionResultType.Invalid
                    ActivationResultMessage = TryFindResource("LicenseSetupKeyInvalid")
                    ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Invalid
                Case LicenseActionResultType.Expired
                    ActivationResultMessage = CStr(TryFindResource("LicenseSetupKeyExpiredOn")) & " " & licEnsee.Message & "."
                    ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Invalid
                Case LicenseActionResultType.Revoked
                    ActivationResultMessage = TryFindResource("LicenseSetupKeyRevoked")
                    ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Invalid
                Case LicenseActionResultType.NoInternetConnection
                    ActivationResultMessage = TryFindResource("LicenseSetupNoInternetConnection")
                    ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Invalid
                Case LicenseActionResultType.NoActivationsLeft
                    ActivationResultMessage = TryFindResource("LicenseSetupNoActivationsLeft")
                    ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Invalid
                ' Any result type not listed above, such as Missing or Failed, gets the generic
                ' failure message.
                Case Else
                    ActivationResultMessage = TryFindResource("LicenseSetupActivationFailed")
                    ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Invalid
            End Select
        Else
            ' If the stored key is empty, the status is Unknown and no message is shown.
            ActivationResultMessage = Nothing
            ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Unknown
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub LicenseSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' If reading the stored key throws, the key is cleared and m_OldLicenseKey stays
            ' Nothing.
            LicenseKey = ProjectSettings.LicenseKey
            m_OldLicenseKey = LicenseKey
        Catch ex As Exception
            LicenseKey = Nothing
        End Try
        ' Automatic activation happens only once consent has been saved by one of the button
        ' handlers.
        If My.Settings.ConsentToActivation Then
            ActivateLicenseAtServer()
            ' Closing here raises the Closing handler, but the dirty flag was just cleared, so no
            ' save prompt appears.
            If ActivationResultStatus = RenleDex.TextBoxFancy.StatusItem.Valid AndAlso m_hideWhenValidated Then
                Me.Close()
            End If
        End If
    End Sub

    Private Sub BGetFreeTrial_Click(sender As Object, e As RoutedEventArgs)
        Try
            System.Diagnostics.Process.Start("https://shop.example/buy/?utm_source=app&utm_medium=license_setup")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LicenseSetup_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The prompt appears only when the key differs from the one loaded and was edited since
        ' the last server attempt. Yes stores the trimmed key without activating it. Cancel keeps
        ' the window open.
        If LicenseKey <> m_OldLicenseKey AndAlso m_LicenseKeyChanged Then
            Select Case MsgBox(CStr(TryFindResource("LicenseSetupKeyChangedMessage")), MsgBoxStyle.YesNoCancel, CStr(TryFindResource("LicenseSetupKeyChangedTitle")))
                Case MsgBoxResult.Yes
                    ProjectSettings.LicenseKey = LicenseKey.Trim()
                Case MsgBoxResult.No
                    ' keep old value
                Case MsgBoxResult.Cancel
                    e.Cancel = True
            End Select
        End If
    End Sub

    Private Sub LicenseKeyChanged(sender As Object, e As Controls.TextChangedEventArgs)
        ' Every edit sets the flag, even one that returns the text to its original value. The key
        ' comparison in Closing filters out that case.
        m_LicenseKeyChanged = True
    End Sub
End Class
