''' <summary>
''' The add-in: the host loads it with PowerPoint's Application and hands out its automation object
''' (SlideFabAPI) to other programs.
''' </summary>
Public Class ThisAddIn

    ''' <summary>
    ''' The add-in's one licence state, handed on to each window's panes and to the make window.
    ''' </summary>
    Public ReadOnly Property LicenseValidation As New LicenseValidation

    Private Sub ThisAddIn_Startup() Handles Me.Startup
        ' Every logger, the API's "SlideFab2" among them, writes to the file HSLogger.GetLog reads.
        Dim appender As New log4net.Appender.FileAppender With {
            .File = IO.Path.Combine(IO.Path.GetTempPath(), "SlideFab.log"),
            .Layout = New log4net.Layout.PatternLayout("%date %-5level %logger - %message%newline")}
        appender.ActivateOptions()
        log4net.Config.BasicConfigurator.Configure(appender)
    End Sub

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        log4net.LogManager.Shutdown()
    End Sub

    Protected Overrides Function RequestComAddInAutomationService() As Object
        Return New SlideFabAPI
    End Function

End Class
