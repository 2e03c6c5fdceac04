Imports SlideFabLogic

''' <summary>
''' The licence gate of the make run (SM_Slide) compares the licence result with the full version:
''' only a valid result is it, and a new LicenseValidation is not. The two-shape limit of an
''' unlicensed run is tested through the API (AutomationApiTests). No test forges a valid licence
''' for a run.
''' </summary>
Public Class LicenceGateTests

    <Fact>
    Public Sub AValidLicenceResultIsTheFullVersion()
        Dim valid As New Licensee.LicenseActionResult(Licensee.LicenseActionResultType.Valid)
        Assert.True(valid.ResultType = AutomationMaker.AM_ValidationResultType.FullVersion)
        Assert.False((New LicenseValidation).LicenseValidatedInternal.ResultType = AutomationMaker.AM_ValidationResultType.FullVersion)
    End Sub

End Class
