' Exposes slide building from an Excel workbook and a PowerPoint template to COM callers. The two
' path-based entry points open what they need, pass the presentation and workbook to MakeSlides,
' and close what they opened in Finally blocks, so cleanup runs even when building fails.
' MakeSlides reads the PowerPoint version with retries, then hands the actual build to an
' AutomationMaker.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports GarveVio
Imports GarveVio.AltaVel
Imports GarveVio.PowerpointFunctions
Imports Microsoft.Office.Core
Imports SlideFabLogic
Imports System.IO
Imports System.IO.Path
Imports System.Windows.Threading
Imports Excel = Microsoft.Office.Interop.Excel
Imports PP = Microsoft.Office.Interop.PowerPoint

<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
Public Class SlideFabAPI
    Implements ISlideFabAPI

    Function Hello() As String Implements ISlideFabAPI.Hello
        Return "Hi"
    End Function

    Sub MakeSlidesFromXlsxPath(ByVal pptInputPath As String, ByVal xlsxPath As String, ByVal pptOutputPath As String, Optional updateLinks As Boolean = False) Implements ISlideFabAPI.MakeSlidesFromXlsxPath
        ' The template opens editable, with a window.
        Dim p As PP.Presentation = Globals.ThisAddIn.Application.Presentations.Open(pptInputPath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
        Dim xlApp = New Excel.Application
        Dim wb As Excel.Workbook = Nothing
        Try
            ' The workbook opens read-only in its own Excel instance.
            wb = xlApp.Workbooks.Open(xlsxPath, updateLinks, TriState.True)
            MakeSlides(p, wb, pptOutputPath)
        Finally
            p.Close()
            ' wb is still Nothing if Workbooks.Open threw, so it is checked before closing, and it
            ' is closed without saving.
            If wb IsNot Nothing Then wb.Close(False)
            xlApp.Quit()
        End Try

    End Sub

    Sub MakeSlidesFromWb(ByVal pptInputPath As String, ByVal wb As Excel.Workbook, ByVal pptOutputPath As String, Optional updateLinks As Boolean = False, Optional withWindow As MsoTriState = MsoTriState.msoFalse) Implements ISlideFabAPI.MakeSlidesFromWb
        Dim mypath = wb.Path
        ' A relative template path is resolved against the workbook's folder, so "t.pptx" becomes
        ' "t.pptx" inside wb.Path.
        If Not IsPathRooted(pptInputPath) Then
            pptInputPath = IO.Path.Combine(mypath, pptInputPath)
        End If
        Dim p As PP.Presentation = Globals.ThisAddIn.Application.Presentations.Open(pptInputPath, MsoTriState.msoFalse, MsoTriState.msoFalse, withWindow)
        Try
            MakeSlides(p, wb, pptOutputPath)
        Finally
            ' Only the presentation is closed here, because the caller still owns the workbook.
            p.Close()
        End Try
    End Sub

    <STAThreadAttribute>
    Sub MakeSlides(ByVal p As PP.Presentation, ByVal wb As Excel.Workbook, Optional ByVal pptOutputPath As String = Nothing) Implements ISlideFabAPI.MakeSlides
        ' Load logger for api
        Dim logger = New HSLogger(log4net.LogManager.GetLogger("SlideFab2"))
        Dim li As New LicenseValidation
        Dim version As String = Nothing


        ' Up to 10 attempts, sleeping i*200 ms after each failure (200, 400 … 2000 ms, at most 11
        ' seconds in all).
        Dim i As Integer = 1
        '' Retry for specified number of times
        Do
            Try
                version = p.Application.Version
            Catch ex As Exception
                Thread.Sleep(i * 200)
            End Try
            i = i + 1
        Loop While version = Nothing And i <= 10
        Dim am As New AutomationMaker(version, IsAtLeastPowerPoint365or2019(p.Application), li, False)


        am.Make(p, wb, False, logger, Dispatcher.CurrentDispatcher, pptOutputPath)

    End Sub

End Class
