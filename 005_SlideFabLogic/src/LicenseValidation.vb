''' <summary>
''' The licence state that the add-in, its panes and the make run share. It starts unvalidated, so
''' a run without a key is limited, not broken.
''' </summary>
Public Class LicenseValidation

    ''' <summary>
    ''' The item name the licence server knows the product by (as AutomationMaker.LoadLicense).
    ''' </summary>
    Private Const LicenseType As String = "SlideFab 2"

    Public Property LicenseValidatedInternal As New Licensee.LicenseActionResult(Licensee.LicenseActionResultType.Missing)

    Public Function ActivateLicense(key As String) As Licensee.LicenseActionResult
        LicenseValidatedInternal = Licensee.LoadLicense(key, LicenseType)
        Return LicenseValidatedInternal
    End Function

    ''' <summary>
    ''' A successful deactivation (Licensee answers Missing) leaves the state unvalidated.
    ''' </summary>
    Public Function DeactivateLicense(key As String, quiet As Boolean) As Licensee.LicenseActionResult
        Dim result As Licensee.LicenseActionResult = Licensee.DeactivateLicense(key, LicenseType, quiet)
        If result.ResultType = Licensee.LicenseActionResultType.Missing Then LicenseValidatedInternal = result
        Return result
    End Function

End Class
