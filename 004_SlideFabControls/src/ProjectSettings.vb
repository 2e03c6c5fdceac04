''' <summary>
''' Shared wrappers over My.Settings. Every setter calls Save at once, so assigning several
''' properties writes the user settings file once per assignment. LicenseKey and
''' AutoCheckForUpdates come from SlideFabLogic's settings.
''' </summary>
Public Class ProjectSettings
    Inherits SlideFabLogic.ProjectSettings
    Public Shared Property Multipane As Boolean
        Get
            Return My.Settings.Multipane
        End Get
        Set(value As Boolean)
            My.Settings.Multipane = value
            My.Settings.Save()
        End Set
    End Property
	''' <summary>
	''' No range check here; a value below one is stored as given.
	''' </summary>
	Public Shared Property OutputPresentationPartitionSize As Integer
		Get
			Return My.Settings.OutputPresentationPartitionSizeInSlides
		End Get
		Set(value As Integer)
			My.Settings.OutputPresentationPartitionSizeInSlides = value
			My.Settings.Save()
		End Set
	End Property

    Public Shared Property RestorePaneVisibility As Boolean
        Get
            Return My.Settings.RestorePaneVisibility
        End Get
        Set(value As Boolean)
            My.Settings.RestorePaneVisibility = value
            My.Settings.Save()
        End Set
    End Property

    Public Shared Property ShowSelectedReferenceEditValueInExcel As Boolean
        Get

            Return My.Settings.ShowSelectedReferenceEditValueInExcel

        End Get

        Set(ByVal value As Boolean)

            My.Settings.ShowSelectedReferenceEditValueInExcel = value
            My.Settings.Save()

        End Set

    End Property

End Class
