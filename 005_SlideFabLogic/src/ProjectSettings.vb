''' <summary>
''' Shared wrappers over SlideFabLogic's My.Settings for the panes. Every setter calls Save at once.
''' </summary>
Public Class ProjectSettings

    Public Shared Property AutoCheckForUpdates As Boolean
        Get
            Return My.Settings.AutoCheckForUpdates
        End Get
        Set(value As Boolean)
            My.Settings.AutoCheckForUpdates = value
            My.Settings.Save()
        End Set
    End Property

    ''' <summary>
    ''' The key that each make run validates (AutomationMaker reads it when it is created).
    ''' </summary>
    Public Shared Property LicenseKey As String
        Get
            Return My.Settings.LicenseKey
        End Get
        Set(value As String)
            My.Settings.LicenseKey = value
            My.Settings.Save()
        End Set
    End Property

End Class
