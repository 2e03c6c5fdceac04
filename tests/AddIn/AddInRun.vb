Imports System.IO
Imports ClosedXML.Excel
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The add-in loaded as the host example loads it (ThisAddIn on the PowerPoint stand-in, its
''' automation object taken as COMAddIn.Object hands it out), with a temp folder holding a workbook
''' and a template made for it: variants Data!A2:A4 (1, 2, 3) through the model-base cell Data!B1,
''' C1 = B1*10, D1 = "Item "&amp;B1, E1 = B1+100, and slides of text shapes linked to its cells.
''' </summary>
Public Class AddInRun
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "slidefab-addin-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly PowerPoint As New PowerPoint.Application
    Public ReadOnly AddIn As New SlideFab2.ThisAddIn(New Microsoft.Office.Tools.Factory, PowerPoint)
    Public ReadOnly Api As Object
    Public ReadOnly WorkbookPath As String = Path.Combine(Folder, "model.xlsx")
    Public ReadOnly TemplatePath As String = Path.Combine(Folder, "template.xml")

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

    ''' <summary>Writes the template: the variant tags, then the given presentation tags (name and value in turn) and slides.</summary>
    Public Function Template(tags As String(), ParamArray slides As XElement()) As String
        Call <presentation>
                 <tag name="SLIDEFAB_VARIANTS" value="Data!$A$2:$A$4"/>
                 <tag name="SLIDEFAB_MODELBASE" value="Data!$B$1"/>
                 <%= AsTags(tags) %>
                 <%= slides %>
             </presentation>.Save(TemplatePath)
        Return TemplatePath
    End Function

    ''' <summary>Tags of the given names and values in turn; an enum value is written as its number.</summary>
    Public Shared Function AsTags(namesAndValues As Object()) As IEnumerable(Of XElement)
        Return From i In Enumerable.Range(0, namesAndValues.Length \ 2) Let v = namesAndValues(2 * i + 1)
               Select <tag name=<%= namesAndValues(2 * i) %> value=<%= If(TypeOf v Is [Enum], CInt(v).ToString, v.ToString) %>/>
    End Function

    ''' <summary>A text box linked in Text mode to a cell of sheet Data (or a full address), with further tags (name and value in turn).</summary>
    Public Shared Function Linked(cell As String, ParamArray tags As String()) As XElement
        Return <shape name=<%= cell %>>
                   <tag name="SLIDEFAB_SHAPESOURCE" value=<%= If(cell.Contains("!"), cell, "Data!" & cell) %>/>
                   <tag name="SLIDEFAB_EXPORTMODE" value="4"/>
                   <%= AsTags(tags) %>
                   <run>template</run>
               </shape>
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
