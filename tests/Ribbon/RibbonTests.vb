Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The ribbon as PowerPoint loads it with the add-in, before any presentation window is open.
''' </summary>
<Collection("Statistics")>
Public Class RibbonTests

    ''' <summary>
    ''' Starts the add-in against a new PowerPoint application with no presentation open and checks
    ''' the ribbon it registers. StartAddIn builds ThisAddIn and calls Start before reading the
    ''' ribbon from Globals, so Start must come first. The language gallery relabels the controls,
    ''' and without a window the Make, Excel-selection and TBSlidesShapes controls are off while
    ''' BKillExcel stays on.
    ''' </summary>
    Private Shared Function StartAddIn() As SlideFab2.SlideFabRibbon
        Dim addIn As New SlideFab2.ThisAddIn(New Microsoft.Office.Tools.Factory, New PowerPoint.Application)
        addIn.Start()
        Return SlideFab2.Globals.Ribbons.SlideFabRibbon
    End Function

    <Fact>
    Public Sub LanguageGalleryRelabelsTheRibbonAndKeepsTheWorkbookStateLabel()
        Dim ribbon = StartAddIn()
        Try
            ' Gallery item 1 gives the German labels. The Finally clicks item 0 so that a failed
            ' assert does not leave the ribbon in German.
            ribbon.GLanguage.PerformClick(1)
            Assert.Equal({"Erstellen", "Steuerung", "Excel-Datei wählen"}, {ribbon.BMake.Label, ribbon.GControl.Label, ribbon.SBExcelSelect.Label})
        Finally
            ribbon.GLanguage.PerformClick(0)
        End Try
        Assert.Equal({"Make", "Control", "Select Excel File"}, {ribbon.BMake.Label, ribbon.GControl.Label, ribbon.SBExcelSelect.Label})
    End Sub

    <Fact>
    Public Sub WithoutAWindowOnlyTheWindowsControlsAreOff()
        Dim ribbon = StartAddIn()
        Assert.Equal({False, False, False}, {ribbon.BMake.Enabled, ribbon.SBExcelSelect.Enabled, ribbon.TBSlidesShapes.Enabled})
        Assert.True(ribbon.BKillExcel.Enabled)
    End Sub

End Class
