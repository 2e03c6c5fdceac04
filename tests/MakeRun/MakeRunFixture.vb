Imports System.IO
Imports System.Windows.Threading
Imports ClosedXML.Excel
Imports GarveVio
Imports SlideFabLogic
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' A make run on a template and workbook made for one test: the add-in's test run (AddInRun:
''' variants Data!A2:A4 = 1, 2, 3 through Data!B1; C1 = B1*10, D1 = "Item "&amp;B1, E1 = B1+100) with
''' further cells, its template (AddInRun.Template), and AutomationMaker.Make
''' called as the COM API calls it, its log kept.
''' </summary>
Public Class MakeRunFixture
    Implements IDisposable

    Public ReadOnly Run As New AddInRun
    Public ReadOnly Log As New log4net.Appender.MemoryAppender
    Public ReadOnly OutputPath As String = Path.Combine(Run.Folder, "output.xml")

    ''' <summary>Sets cells of sheet Data: address and value in turn; a text starting with "=" is a formula.</summary>
    Public Sub Cells(ParamArray addressesAndValues As Object())
        Using book As New XLWorkbook(Run.WorkbookPath)
            For i As Integer = 0 To addressesAndValues.Length - 1 Step 2
                Dim cell = book.Worksheet("Data").Cell(CStr(addressesAndValues(i)))
                Dim v As Object = addressesAndValues(i + 1)
                If TypeOf v Is String AndAlso CStr(v).StartsWith("=") Then cell.FormulaA1 = CStr(v).Substring(1) Else cell.Value = XLCellValue.FromObject(v)
            Next
            book.Save()
        End Using
    End Sub

    ''' <summary>Makes the output as the COM API's MakeSlides does, with the given partition size; without toOutputPath, where the template's tags say, as the ribbon's Make does.</summary>
    Public Function Make(Optional partitionSize As Integer = 100, Optional toOutputPath As Boolean = True) As String
        Dim repository = log4net.LogManager.CreateRepository(Guid.NewGuid.ToString)
        log4net.Config.BasicConfigurator.Configure(repository, Log)
        Dim logger As New AltaVel.HSLogger(log4net.LogManager.GetLogger(repository.Name, "MakeRun"))
        Dim p As PowerPoint.Presentation = Run.PowerPoint.Presentations.Open(Run.TemplatePath)
        Dim wb = Run.OpenWorkbook()
        Dim am As New AutomationMaker(p.Application.Version, True, New LicenseValidation) With {.OutputPresentationPartitionSizeInSlides = partitionSize}
        am.Make(p, wb, False, logger, Dispatcher.CurrentDispatcher, If(toOutputPath, OutputPath, Nothing))
        p.Close()
        wb.Close(False)
        Return OutputPath
    End Function

    ''' <summary>Runs the preflight on the template for the workbook's current state (one pass).</summary>
    Public Function PreFlight() As List(Of PF_Presentation)
        Dim p As PowerPoint.Presentation = Run.PowerPoint.Presentations.Open(Run.TemplatePath)
        Dim am As New AutomationMaker(p.Application.Version, True, New LicenseValidation)
        Return am.PreFlight(p, Run.OpenWorkbook(), True)
    End Function

    ''' <summary>The messages logged at the given level or above.</summary>
    Public Function Logged(level As log4net.Core.Level) As String()
        Return Log.GetEvents().Where(Function(e) e.Level >= level).Select(Function(e) e.RenderedMessage).ToArray
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run.Dispose()
    End Sub
End Class
