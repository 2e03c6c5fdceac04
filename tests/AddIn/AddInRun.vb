Imports System.IO
Imports ClosedXML.Excel
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The add-in loaded as the host example loads it (ThisAddIn on the PowerPoint stand-in, its
''' automation object taken as COMAddIn.Object hands it out), with a temp folder holding a workbook
''' and a template made for it: variants Data!A2:A4 (1, 2, 3) through the model-base cell Data!B1,
''' and one slide of text shapes linked to C1 (B1*10), D1 ("Item " and B1) and E1 (B1+100).
''' </summary>
Public Class AddInRun
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "slidefab-addin-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly PowerPoint As New PowerPoint.Application
    Public ReadOnly AddIn As New SlideFab2.ThisAddIn(New Microsoft.Office.Tools.Factory, PowerPoint)
    Public ReadOnly Api As Object
    Public ReadOnly WorkbookPath As String = Path.Combine(Folder, "model.xlsx")

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Using book As New XLWorkbook()
            Dim data = book.Worksheets.Add("Data")
            data.Cell("A2").Value = 1 : data.Cell("A3").Value = 2 : data.Cell("A4").Value = 3
            data.Cell("B1").Value = 0
            data.Cell("C1").FormulaA1 = "B1*10"
            data.Cell("D1").FormulaA1 = """Item ""&B1"
            data.Cell("E1").FormulaA1 = "B1+100"
            book.SaveAs(WorkbookPath)
        End Using
        AddIn.Start()
        Api = AddIn.GetAutomationObject()
    End Sub

    ''' <summary>Writes the template (with the given presentation tags, name and value in turn) linking its first shapeCount cells of C1:E1.</summary>
    Public Function Template(shapeCount As Integer, ParamArray tags As String()) As String
        Dim file As String = Path.Combine(Folder, "template.xml")
        Dim x = <presentation>
                    <tag name="SLIDEFAB_VARIANTS" value="Data!$A$2:$A$4"/>
                    <tag name="SLIDEFAB_MODELBASE" value="Data!$B$1"/>
                    <%= From i In Enumerable.Range(0, tags.Length \ 2) Select <tag name=<%= tags(2 * i) %> value=<%= tags(2 * i + 1) %>/> %>
                    <slide>
                        <%= From c In "CDE".Take(shapeCount) Select
                            <shape name=<%= c %>>
                                <tag name="SLIDEFAB_SHAPESOURCE" value=<%= "Data!$" & c & "$1" %>/>
                                <tag name="SLIDEFAB_EXPORTMODE" value="4"/>
                                <run>template</run>
                            </shape> %>
                    </slide>
                </presentation>
        x.Save(file)
        Return file
    End Function

    ''' <summary>Opens a made presentation and returns each slide's shape texts joined by "|".</summary>
    Public Function Texts(file As String) As String()
        Dim p As PowerPoint.Presentation = PowerPoint.Presentations.Open(file)
        Dim result = p.Slides.Cast(Of PowerPoint.Slide).Select(Function(s) String.Join("|", s.Shapes.Cast(Of PowerPoint.Shape).Select(Function(sh) sh.TextFrame.TextRange.Text))).ToArray()
        p.Close()
        Return result
    End Function

    Public Function OpenWorkbook() As Excel.Workbook
        Return (New Excel.Application).Workbooks.Open(WorkbookPath)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        AddIn.Stop()
        Directory.Delete(Folder, True)
    End Sub
End Class
