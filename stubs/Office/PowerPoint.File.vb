' Stand-in for the PowerPoint object model: the stand-in's own plain XML file format for
' presentations (Presentations.Open, SaveAs, SaveCopyAs, InsertFromFile), described in the README
' ("PowerPoint stand-in file format"). What needs a renderer (PDF, slide images) is written as a
' plain placeholder file.
Imports System.Globalization
Imports System.Xml
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Friend Module PresentationFile
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Friend Sub Load(p As Presentation, path As String)
            Dim root As XElement
            Try
                root = XElement.Load(path, LoadOptions.PreserveWhitespace)
            Catch ex As XmlException
                Throw New System.Runtime.InteropServices.COMException("PowerPoint can't read " & path & ": " & ex.Message)
            End Try
            p.PageSetup.SlideWidth = Num(root, "slideWidth", 960)
            p.PageSetup.SlideHeight = Num(root, "slideHeight", 540)
            ReadTags(root, p.Tags)
            For Each d In root.Elements("design")
                p.Designs.Add(CStr(d.Attribute("name")))
            Next
            For Each s In root.Elements("slide")
                Dim slide = ReadSlide(p, s, keepId:=True)
                slide.SectionName = CStr(s.Attribute("section"))
                p.Slides.List.Add(slide)
            Next
            p.Saved = MsoTriState.msoTrue
        End Sub

        ''' <summary>
        ''' Keeps less than a PowerPoint file does. It writes the slide size, designs, sections,
        ''' tags, hidden flags, shape geometry and rotation, placeholder types, table sizes, charts,
        ''' picture paths, links and the character formats of text. It does not write fills, lines,
        ''' paragraph formats, word wrap, auto size, anchors, visibility, titles, aspect locks,
        ''' action settings or the text of table cells.
        ''' </summary>
        Friend Sub Write(p As Presentation, path As String, format As PpSaveAsFileType)
            If format = PpSaveAsFileType.ppSaveAsPDF Then
                IO.File.WriteAllText(path, "%PDF-1.4" & vbLf & "% placeholder written by the PowerPoint stand-in: no renderer here" & vbLf & "%%EOF" & vbLf)
                Return
            End If
            Dim root As New XElement("presentation", New XAttribute("slideWidth", p.PageSetup.SlideWidth), New XAttribute("slideHeight", p.PageSetup.SlideHeight))
            WriteTags(root, p.Tags)
            For Each d In p.Designs.List
                root.Add(New XElement("design", New XAttribute("name", d.Name)))
            Next
            For Each s In p.Slides.List
                Dim e = SlideElement(s)
                If s.SectionName IsNot Nothing Then e.Add(New XAttribute("section", s.SectionName))
                root.Add(e)
            Next
            Using w = XmlWriter.Create(path, New XmlWriterSettings With {.Indent = True, .NewLineHandling = NewLineHandling.Entitize})
                root.Save(w)
            End Using
        End Sub

        ''' <summary>A slide as its element (sections are the presentation's business).</summary>
        Friend Function SlideElement(s As Slide) As XElement
            Dim e As New XElement("slide", New XAttribute("id", s.SlideID), New XAttribute("name", s.Name))
            If s.Design IsNot Nothing Then e.Add(New XAttribute("design", s.Design.Name))
            If s.SlideShowTransition.Hidden = MsoTriState.msoTrue Then e.Add(New XAttribute("hidden", "true"))
            WriteTags(e, s.Tags)
            WriteShapes(e, s.Shapes)
            If s.NotesSlide.Shapes.Count > 0 Then
                Dim notes As New XElement("notes")
                WriteShapes(notes, s.NotesSlide.Shapes)
                e.Add(notes)
            End If
            Return e
        End Function

        ''' <summary>A new slide of p from its element (not yet in p's slide list). A file's slide
        ''' keeps its id where p has no slide with it; a copied slide gets a new one.</summary>
        Friend Function ReadSlide(p As Presentation, e As XElement, keepId As Boolean) As Slide
            Dim id As Integer = If(keepId, CInt(Num(e, "id", 0)), 0)
            If id < 256 OrElse p.Slides.List.Any(Function(x) x.SlideID = id) Then id = 0
            Dim s As New Slide(p, id:=id)
            If e.Attribute("name") IsNot Nothing Then s.Name = CStr(e.Attribute("name"))
            s.Design = p.Designs.Add(If(CStr(e.Attribute("design")), p.Designs.Item(1).Name))
            If Bool(e, "hidden") Then s.SlideShowTransition.Hidden = MsoTriState.msoTrue
            ReadTags(e, s.Tags)
            ReadShapes(e, s.Shapes)
            If e.Element("notes") IsNot Nothing Then ReadShapes(e.Element("notes"), s.NotesSlide.Shapes)
            Return s
        End Function

        Private Sub WriteShapes(parent As XElement, shapes As Shapes)
            For Each sh In shapes.List
                parent.Add(ShapeElement(sh))
            Next
        End Sub

        Friend Function ShapeElement(sh As Shape) As XElement
            Dim e As New XElement("shape", New XAttribute("id", sh.Id), New XAttribute("name", sh.Name), New XAttribute("type", sh.Type.ToString().Substring(3)),
                                  New XAttribute("left", sh.Left), New XAttribute("top", sh.Top), New XAttribute("width", sh.Width), New XAttribute("height", sh.Height))
            If sh.Rotation <> 0 Then e.Add(New XAttribute("rotation", sh.Rotation))
            If sh.Type = MsoShapeType.msoPlaceholder Then e.Add(New XAttribute("placeholder", sh.PlaceholderType.ToString().Substring(13)))
            If sh.Table IsNot Nothing Then e.Add(New XAttribute("rows", sh.Table.Rows.Count), New XAttribute("columns", sh.Table.Columns.Count))
            If sh.PictureFile IsNot Nothing Then e.Add(New XAttribute("picture", sh.PictureFile))
            If sh.LinkFormat.SourceFullName <> "NULL" Then e.Add(New XAttribute("link", sh.LinkFormat.SourceFullName))
            WriteTags(e, sh.Tags)
            If sh.Chart IsNot Nothing Then e.Add(ChartElement(sh.Chart))
            Dim t = sh.Text
            If sh.HasTextFrame = MsoTriState.msoTrue AndAlso t.Text.Length = 0 Then
                e.Add(RunElement("", t.BaseFormat))
            ElseIf sh.HasTextFrame = MsoTriState.msoTrue Then
                Dim i As Integer = 0
                While i < t.Text.Length
                    Dim j As Integer = i + 1
                    While j < t.Text.Length AndAlso t.Formats(j).SameAs(t.Formats(i))
                        j += 1
                    End While
                    e.Add(RunElement(t.Text.Substring(i, j - i), t.Formats(i)))
                    i = j
                End While
            End If
            Return e
        End Function

        Private Sub ReadShapes(parent As XElement, shapes As Shapes)
            For Each e In parent.Elements("shape")
                ReadShape(e, shapes, keepId:=True)
            Next
        End Sub

        ''' <summary>Adds the element's shape on top of the shapes (with a new id unless kept).</summary>
        Friend Function ReadShape(e As XElement, shapes As Shapes, keepId As Boolean) As Shape
            Dim typeName As String = If(CStr(e.Attribute("type")), "TextBox")
            Dim type As MsoShapeType = CType(If(IsNumeric(typeName), CInt(typeName), [Enum].Parse(GetType(MsoShapeType), "mso" & typeName, True)), MsoShapeType)
            Dim sh = shapes.Add(type, Num(e, "left", 0), Num(e, "top", 0), Num(e, "width", 100), Num(e, "height", 50), If(keepId, CInt(Num(e, "id", 0)), 0))
            If e.Attribute("name") IsNot Nothing Then sh.Name = CStr(e.Attribute("name"))
            sh.Rotation = Num(e, "rotation", 0)
            If e.Attribute("placeholder") IsNot Nothing Then sh.PlaceholderType = CType([Enum].Parse(GetType(PpPlaceholderType), "ppPlaceholder" & CStr(e.Attribute("placeholder")), True), PpPlaceholderType)
            If type = MsoShapeType.msoTable Then sh.Table = New Table(sh, CInt(Num(e, "rows", 1)), CInt(Num(e, "columns", 1)))
            If type = MsoShapeType.msoChart Then sh.Chart = ReadChart(e.Element("chart"))
            sh.PictureFile = CStr(e.Attribute("picture"))
            If e.Attribute("link") IsNot Nothing Then
                sh.LinkFormat.SourceFullName = CStr(e.Attribute("link"))
                If sh.Chart IsNot Nothing Then sh.Chart.ChartData.IsLinked = True
            End If
            ReadTags(e, sh.Tags)
            For Each r In e.Elements("run")
                Dim f As CharFormat = ReadFormat(r)
                sh.Text.Text &= r.Value
                For i As Integer = 1 To r.Value.Length
                    sh.Text.Formats.Add(f.Clone())
                Next
                sh.Text.BaseFormat = f.Clone()
            Next
            Return sh
        End Function

        Private Function ChartElement(c As Chart) As XElement
            Dim e As New XElement("chart", New XAttribute("type", CInt(c.ChartType)), New XAttribute("plotBy", c.PlotBy.ToString().Substring(2)))
            If c.HasTitle Then e.Add(New XAttribute("title", c.ChartTitle.Caption))
            For Each s In c.SeriesList
                e.Add(New XElement("series", New XAttribute("name", s.Name), New XAttribute("values", If(s.Values, "")), New XAttribute("xvalues", If(s.XValues, ""))))
            Next
            Dim data As New XElement("data")
            For Each row In c.ChartData.ReadGrid()
                data.Add(New XElement("row", row.Select(Function(v) New XElement("c", If(v Is Nothing, Nothing, Convert.ToString(v, Inv))))))
            Next
            e.Add(data)
            Return e
        End Function

        Private Function ReadChart(e As XElement) As Chart
            Dim c As New Chart
            If e Is Nothing Then Return c
            c.ChartType = CType(CInt(Num(e, "type", XlChartType.xlColumnClustered)), XlChartType)
            If e.Attribute("plotBy") IsNot Nothing Then c.PlotBy = CType([Enum].Parse(GetType(XlRowCol), "xl" & CStr(e.Attribute("plotBy")), True), XlRowCol)
            If e.Attribute("title") IsNot Nothing Then c.HasTitle = True : c.ChartTitle.Caption = CStr(e.Attribute("title"))
            For Each s In e.Elements("series")
                Dim series = CType(c.SeriesCollection(), SeriesCollection).NewSeries()
                series.Name = CStr(s.Attribute("name"))
                series.Values = CStr(s.Attribute("values"))
                series.XValues = CStr(s.Attribute("xvalues"))
            Next
            ' A cell that reads as a number is a number; an empty one is empty.
            For Each row In e.Elements("data").Elements("row")
                c.ChartData.Grid.Add(row.Elements("c").Select(Function(x) If(x.Value = "", Nothing, If(Double.TryParse(x.Value, NumberStyles.Float, Inv, Nothing), CObj(Double.Parse(x.Value, Inv)), x.Value))).ToList())
            Next
            Return c
        End Function

        Private Function RunElement(text As String, f As CharFormat) As XElement
            Dim d As New CharFormat
            Dim e As New XElement("run", New XAttribute("font", f.Name), New XAttribute("size", f.Size))
            If f.Bold Then e.Add(New XAttribute("bold", "true"))
            If f.Italic Then e.Add(New XAttribute("italic", "true"))
            If f.Underline Then e.Add(New XAttribute("underline", "true"))
            If f.Subscript Then e.Add(New XAttribute("subscript", "true"))
            If f.Superscript Then e.Add(New XAttribute("superscript", "true"))
            If f.Strike Then e.Add(New XAttribute("strike", "true"))
            If f.Shadow Then e.Add(New XAttribute("shadow", "true"))
            If f.Color <> 0 Then e.Add(New XAttribute("color", f.Color))
            e.Add(text)
            Return e
        End Function

        Private Function ReadFormat(e As XElement) As CharFormat
            Dim f As New CharFormat
            If e.Attribute("font") IsNot Nothing Then f.Name = CStr(e.Attribute("font"))
            f.Size = Num(e, "size", f.Size)
            f.Bold = Bool(e, "bold") : f.Italic = Bool(e, "italic") : f.Underline = Bool(e, "underline")
            f.Subscript = Bool(e, "subscript") : f.Superscript = Bool(e, "superscript")
            f.Strike = Bool(e, "strike") : f.Shadow = Bool(e, "shadow")
            f.Color = CInt(Num(e, "color", 0))
            Return f
        End Function

        Private Sub WriteTags(e As XElement, tags As Tags)
            For i As Integer = 0 To tags.Names.Count - 1
                e.Add(New XElement("tag", New XAttribute("name", tags.Names(i)), New XAttribute("value", tags.Values(i))))
            Next
        End Sub

        Private Sub ReadTags(e As XElement, tags As Tags)
            For Each t In e.Elements("tag")
                tags.Add(CStr(t.Attribute("name")), If(CStr(t.Attribute("value")), t.Value))
            Next
        End Sub

        Private Function Num(e As XElement, name As String, fallback As Single) As Single
            Dim a = e.Attribute(name)
            Return If(a Is Nothing, fallback, Single.Parse(a.Value, Inv))
        End Function

        Private Function Bool(e As XElement, name As String) As Boolean
            Dim v As String = CStr(e.Attribute(name))
            Return v IsNot Nothing AndAlso (v.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse v = "1" OrElse v = "-1")
        End Function

        ''' <summary>A blank white image of the size, PNG when the filter names it, else JPEG.</summary>
        Friend Sub WritePlaceholderImage(fileName As String, filterName As String, width As Integer, height As Integer)
            Using bmp As New System.Drawing.Bitmap(Math.Max(width, 1), Math.Max(height, 1))
                Using g = System.Drawing.Graphics.FromImage(bmp)
                    g.Clear(System.Drawing.Color.White)
                End Using
                bmp.Save(fileName, If(String.Equals(filterName, "PNG", StringComparison.OrdinalIgnoreCase), System.Drawing.Imaging.ImageFormat.Png, System.Drawing.Imaging.ImageFormat.Jpeg))
            End Using
        End Sub
    End Module

End Namespace
