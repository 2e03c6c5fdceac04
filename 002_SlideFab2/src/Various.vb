''' <summary>
''' Windows the ribbon opens for the whole add-in.
''' </summary>
Public Module Various

    ''' <summary>
    ''' The welcome screen, with the add-in's version and the ways to enter or buy a licence.
    ''' </summary>
    Public Sub ShowSplashScreen(version As String)
        Dim splash As New SlideFabControls.SplashScreen(My.Settings.Locale, Globals.ThisAddIn.LicenseValidation) With {.Version = version}
        splash.ShowDialog()
    End Sub

End Module
