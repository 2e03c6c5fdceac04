Imports System.IO
Imports ClosedXML.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' A make run through the add-in's API (AddInRun) on a workbook and a one-variant template made
''' by the test: Make saves the workbook as book.xlsx, writes the slides into the template, makes
''' the output and opens it.
''' </summary>
Public Class ExportModeRun
    Implements IDisposable

    Public ReadOnly Run As New AddInRun
    Public ReadOnly Book As New XLWorkbook
    Public ReadOnly Data As IXLWorksheet = Book.Worksheets.Add("Data")
    Private output As PowerPoint.Presentation

    ''' <summary>The made output file.</summary>
    Public ReadOnly Property Result As String
        Get
            Return Path.Combine(Folder, "result.xml")
        End Get
    End Property

    Public ReadOnly Property Folder As String
        Get
            Return Run.Folder
        End Get
    End Property

    ''' <summary>A template shape filled in the export mode from the source, with more tags as name and value in turn.</summary>
    Public Shared Function Linked(mode As SlideFabLogic.SM_Shape.SM_ExportMode, source As String, box As String, ParamArray tags As Object()) As XElement
        Dim b = box.Split(","c)
        Return <shape name=<%= source %> type=<%= If(mode = SlideFabLogic.SM_Shape.SM_ExportMode.Chart OrElse mode = SlideFabLogic.SM_Shape.SM_ExportMode.LinkedElement, "Chart", "TextBox") %>
                   left=<%= b(0) %> top=<%= b(1) %> width=<%= b(2) %> height=<%= b(3) %>>
                   <tag name="SLIDEFAB_EXPORTMODE" value=<%= CInt(mode) %>/>
                   <%= If(source = "", Nothing, <tag name="SLIDEFAB_SHAPESOURCE" value=<%= "Data!" & source %>/>) %>
                   <%= AddInRun.AsTags(tags) %>
               </shape>
    End Function

    ''' <summary>A blank PNG image of the size in pixels in the folder.</summary>
    Public Sub Image(name As String, width As Integer, height As Integer)
        Using bmp As New System.Drawing.Bitmap(width, height)
            bmp.Save(Path.Combine(Folder, name), System.Drawing.Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>Makes the output from the template holding the slides; returns its slides.</summary>
    Public Function Make(ParamArray slides As XElement()) As PowerPoint.Slides
        Dim bookPath As String = Path.Combine(Folder, "book.xlsx")
        Book.SaveAs(bookPath)
        Dim template As String = Path.Combine(Folder, "template.xml")
        Call <presentation><%= slides %></presentation>.Save(template)
        Run.Api.MakeSlidesFromXlsxPath(template, bookPath, Result)
        output = Run.PowerPoint.Presentations.Open(Result)
        Return output.Slides
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        output?.Close()
        Book.Dispose()
        Run.Dispose()
    End Sub
End Class
