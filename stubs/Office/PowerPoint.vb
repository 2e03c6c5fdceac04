' Stand-in for the PowerPoint object model (Microsoft.Office.Interop.PowerPoint): no PowerPoint
' here. Presentations live in memory (slides, shapes, tags, text with its formatting, notes,
' sections); Presentations.Open, SaveAs, SaveCopyAs and InsertFromFile use the stand-in's own
' plain XML format (PowerPoint.File.vb, described in the README). Only what the project's code
' calls; enum values are the documented Office values. It raises no window events.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpPlaceholderType
        ppPlaceholderBody = 2
        ppPlaceholderObject = 7
        ppPlaceholderBitmap = 9
        ppPlaceholderPicture = 18
    End Enum

    Public Enum PpSaveAsFileType
        ppSaveAsDefault = 11
        ppSaveAsPDF = 32
    End Enum

    Public Enum PpParagraphAlignment
        ppAlignLeft = 1
        ppAlignCenter = 2
        ppAlignRight = 3
        ppAlignJustify = 4
        ppAlignDistribute = 5
    End Enum

    ''' <summary>The host program: its presentations and add-ins.</summary>
    Public Class Application
        Public Sub New()
            Presentations = New Presentations(Me)
        End Sub

        Public ReadOnly Property Presentations As Presentations
        Public ReadOnly Property COMAddIns As New COMAddIns
        Public ReadOnly Property AddIns As New AddIns
        ''' <summary>
        ''' This stub gives a fixed value, where PowerPoint gives the version that is running.
        ''' </summary>
        Public Property Version As String = "16.0"
        Public Property Visible As MsoTriState = MsoTriState.msoFalse

        Public Property Caption As String = "PowerPoint"

        ''' <summary>No windows here: the null window handle.</summary>
        Public ReadOnly Property HWND As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As DocumentWindow
            Get
                ' Gives the window of the last presentation in the list that has one, where
                ' PowerPoint gives the window that is active.
                Dim p = Presentations.List.LastOrDefault(Function(x) x.Windows.Count > 0)
                If p Is Nothing Then Throw New COMException("No window is open.")
                Return p.Windows(1)
            End Get
        End Property

        ''' <summary>
        ''' Does nothing in this stub, where PowerPoint brings its application window to the front.
        ''' </summary>
        Public Sub Activate()
        End Sub

        ''' <summary>Closes every presentation.</summary>
        Public Sub Quit()
            ' Only the presentations are closed, without saving, and nothing else stops, where
            ' PowerPoint quits the application.
            For Each p In Presentations.List.ToList()
                p.Close()
            Next
        End Sub

        Public ReadOnly Property ActivePresentation As Presentation
            Get
                ' Gives the last presentation in the list, where Add, Open and
                ' DocumentWindow.Activate put it, even one opened without a window. PowerPoint
                ' gives the presentation of the active window.
                If Presentations.List.Count = 0 Then Throw New COMException("No presentation is open.")
                Return Presentations.List.Last()
            End Get
        End Property
    End Class

    ''' <summary>The open presentations, by 1-based index or by name.</summary>
    Public Class Presentations
        Inherits StandInCollection(Of Presentation)
        Private ReadOnly app As Application
        Private untitled As Integer

        Friend Sub New(app As Application)
            Me.app = app
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return app
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Presentation
            Get
                If TypeOf Index Is String Then
                    Dim n As String = CStr(Index)
                    Dim p = List.Find(Function(x) String.Equals(x.Name, n, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(x.FullName, n, StringComparison.OrdinalIgnoreCase) OrElse
                                                  String.Equals(IO.Path.GetFileNameWithoutExtension(x.Name), n, StringComparison.OrdinalIgnoreCase))
                    If p Is Nothing Then Throw New COMException("Presentation not found: " & n)
                    Return p
                End If
                Return ItemAt(List, CInt(Index))
            End Get
        End Property

        Public Function Add(Optional WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            untitled += 1
            Dim p As New Presentation(app, "Presentation" & untitled, WithWindow)
            List.Add(p)
            Return p
        End Function

        ''' <summary>Reads a presentation in the stand-in's XML format.</summary>
        Public Function Open(FileName As String, Optional [ReadOnly] As MsoTriState = MsoTriState.msoFalse, Optional Untitled As MsoTriState = MsoTriState.msoFalse, Optional WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            Dim full As String = IO.Path.GetFullPath(FileName)
            If Not IO.File.Exists(full) Then Throw New COMException("PowerPoint can't open the file: " & FileName)
            Dim p As New Presentation(app, IO.Path.GetFileName(full), WithWindow)
            PresentationFile.Load(p, full)
            If Untitled <> MsoTriState.msoTrue Then p.FilePath = full
            p.IsReadOnly = [ReadOnly] = MsoTriState.msoTrue
            List.Add(p)
            Return p
        End Function
    End Class

    Public Class Presentation
        Friend FilePath As String
        Friend IsReadOnly As Boolean
        Friend NextSlideId As Integer = 256
        Private ReadOnly title As String

        Friend Sub New(app As Application, title As String, withWindow As MsoTriState)
            Application = app
            Me.title = title
            Slides = New Slides(Me)
            Windows = New DocumentWindows
            If withWindow <> MsoTriState.msoFalse Then Windows.List.Add(New DocumentWindow(Me))
            Designs = New Designs
            Designs.Add("Office Theme")
            SlideMaster = New Master(Me)
            PageSetup = New PageSetup
            SectionProperties = New SectionProperties(Me)
        End Sub

        Public ReadOnly Property Application As Application
        Public ReadOnly Property Slides As Slides
        Public ReadOnly Property Tags As New Tags
        Public ReadOnly Property Windows As DocumentWindows
        Public ReadOnly Property Designs As Designs
        Public ReadOnly Property SlideMaster As Master
        Public ReadOnly Property PageSetup As PageSetup
        Public ReadOnly Property SectionProperties As SectionProperties
        ''' <summary>
        ''' In this stub only adding, pasting, moving, duplicating, inserting or deleting slides
        ''' clears this, and Load and SaveAs set it. Edits to shapes, text, tags or sections leave
        ''' it as it was, where PowerPoint clears it on any change.
        ''' </summary>
        Public Property Saved As MsoTriState = MsoTriState.msoTrue

        Public ReadOnly Property Parent As Object
            Get
                Return Application
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return If(FilePath Is Nothing, title, IO.Path.GetFileName(FilePath))
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return If(FilePath, title)
            End Get
        End Property

        ''' <summary>The folder of the file, or "" when not saved yet.</summary>
        Public ReadOnly Property Path As String
            Get
                Return If(FilePath Is Nothing, "", IO.Path.GetDirectoryName(FilePath))
            End Get
        End Property

        Public ReadOnly Property [ReadOnly] As MsoTriState
            Get
                Return If(IsReadOnly, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        ''' <summary>Writes the file and from then on stands for it. PDF writes a placeholder.</summary>
        Public Sub SaveAs(FileName As String, Optional FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault, Optional EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoTriStateMixed)
            ' EmbedTrueTypeFonts is ignored in this stub, as it is in SaveCopyAs, where PowerPoint
            ' embeds the fonts when it is msoTrue.
            Dim full As String = IO.Path.GetFullPath(If(IO.Path.IsPathRooted(FileName) OrElse Path = "", FileName, IO.Path.Combine(Path, FileName)))
            PresentationFile.Write(Me, full, FileFormat)
            If FileFormat <> PpSaveAsFileType.ppSaveAsPDF Then
                FilePath = full
                IsReadOnly = False
                Saved = MsoTriState.msoTrue
            End If
        End Sub

        ''' <summary>Writes a copy; the presentation keeps its own name and state.</summary>
        Public Sub SaveCopyAs(FileName As String, Optional FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault, Optional EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoTriStateMixed)
            PresentationFile.Write(Me, IO.Path.GetFullPath(FileName), FileFormat)
        End Sub

        Public Sub Save()
            If FilePath Is Nothing Then Throw New COMException("The presentation has no file yet.")
            SaveAs(FilePath)
        End Sub

        Public Sub Close()
            Application.Presentations.List.Remove(Me)
            Windows.List.Clear()
        End Sub
    End Class

    Public Class DocumentWindow
        Private ReadOnly pres As Presentation

        Friend Sub New(pres As Presentation)
            Me.pres = pres
        End Sub

        Public ReadOnly Property Presentation As Presentation
            Get
                Return pres
            End Get
        End Property

        ''' <summary>No windows here: the null window handle.</summary>
        Public ReadOnly Property HWND As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>Brings its presentation last in the list, where ActivePresentation reads it.</summary>
        Public Sub Activate()
            Dim list = pres.Application.Presentations.List
            If list.Remove(pres) Then list.Add(pres)
        End Sub
    End Class

    Public Class DocumentWindows
        Inherits StandInCollection(Of DocumentWindow)

        Default Public ReadOnly Property Item(Index As Integer) As DocumentWindow
            Get
                Return ItemAt(List, Index)
            End Get
        End Property
    End Class

    ''' <summary>Tags: name/value pairs; names are kept in upper case and looked up without case.
    ''' A missing tag reads as "".</summary>
    Public Class Tags
        Implements IEnumerable
        Friend ReadOnly Names As New List(Of String)
        Friend ReadOnly Values As New List(Of String)

        Public ReadOnly Property Count As Integer
            Get
                Return Names.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Name As String) As String
            Get
                Dim i As Integer = Names.IndexOf(If(Name, "").ToUpperInvariant())
                Return If(i < 0, "", Values(i))
            End Get
        End Property

        Public Sub Add(Name As String, Value As String)
            Dim key As String = Name.ToUpperInvariant()
            Dim i As Integer = Names.IndexOf(key)
            If i < 0 Then
                Names.Add(key)
                Values.Add(If(Value, ""))
            Else
                Values(i) = If(Value, "")
            End If
        End Sub

        Public Sub Delete(Name As String)
            Dim i As Integer = Names.IndexOf(If(Name, "").ToUpperInvariant())
            If i >= 0 Then
                Names.RemoveAt(i)
                Values.RemoveAt(i)
            End If
        End Sub

        Public Function Name(Index As Integer) As String
            Return ItemAt(Names, Index)
        End Function

        Public Function Value(Index As Integer) As String
            Return ItemAt(Values, Index)
        End Function

        Friend Sub CopyTo(target As Tags)
            For i As Integer = 0 To Names.Count - 1
                target.Add(Names(i), Values(i))
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Names.GetEnumerator()
        End Function
    End Class

    Public Class Design
        Friend Owner As Designs

        Public Property Name As String

        Public ReadOnly Property Index As Integer
            Get
                Return Owner.List.IndexOf(Me) + 1
            End Get
        End Property
    End Class

    Public Class Designs
        Inherits StandInCollection(Of Design)

        Default Public ReadOnly Property Item(Index As Object) As Design
            Get
                If TypeOf Index Is String Then
                    Dim d = List.Find(Function(x) x.Name = CStr(Index))
                    If d Is Nothing Then Throw New COMException("Design not found: " & CStr(Index))
                    Return d
                End If
                Return ItemAt(List, CInt(Index))
            End Get
        End Property

        ''' <summary>The design of this name, added when missing.</summary>
        Friend Function Add(name As String) As Design
            Dim d = List.Find(Function(x) x.Name = name)
            If d Is Nothing Then
                d = New Design With {.Name = name, .Owner = Me}
                List.Add(d)
            End If
            Return d
        End Function
    End Class

    ''' <summary>The slide master; its size is the slide size.</summary>
    Public Class Master
        Private ReadOnly pres As Presentation

        Friend Sub New(pres As Presentation)
            Me.pres = pres
        End Sub

        Public ReadOnly Property CustomLayouts As New CustomLayouts

        Public ReadOnly Property Width As Single
            Get
                Return pres.PageSetup.SlideWidth
            End Get
        End Property

        Public ReadOnly Property Height As Single
            Get
                Return pres.PageSetup.SlideHeight
            End Get
        End Property
    End Class

    Public Class PageSetup
        Public Property SlideWidth As Single = 960
        Public Property SlideHeight As Single = 540
    End Class

    ''' <summary>Sections: a section starts at each slide that carries a section name.</summary>
    Public Class SectionProperties
        Private ReadOnly pres As Presentation

        Friend Sub New(pres As Presentation)
            Me.pres = pres
        End Sub

        Private ReadOnly Property Starts As List(Of Slide)
            Get
                Return pres.Slides.List.Where(Function(s) s.SectionName IsNot Nothing).ToList()
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Starts.Count
            End Get
        End Property

        Public Function Name(sectionIndex As Integer) As String
            Return ItemAt(Starts, sectionIndex).SectionName
        End Function

        Public Function FirstSlide(sectionIndex As Integer) As Integer
            Return ItemAt(Starts, sectionIndex).SlideIndex
        End Function

        ''' <summary>Starts a section at the slide; slides before the first section get a
        ''' "Default Section", as PowerPoint gives them. Returns the new section's index.</summary>
        Public Function AddBeforeSlide(SlideIndex As Integer, sectionName As String) As Integer
            Dim s As Slide = pres.Slides.Item(SlideIndex)
            If Starts.Count = 0 AndAlso SlideIndex > 1 Then pres.Slides.List(0).SectionName = "Default Section"
            s.SectionName = If(sectionName, "")
            Return Starts.IndexOf(s) + 1
        End Function
    End Class

    ''' <summary>The slides of a presentation, by 1-based index.</summary>
    Public Class Slides
        Inherits StandInCollection(Of Slide)
        Private ReadOnly pres As Presentation

        Friend Sub New(pres As Presentation)
            Me.pres = pres
        End Sub

        Public ReadOnly Property Parent As Presentation
            Get
                Return pres
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Slide
            Get
                If TypeOf Index Is String Then
                    Dim s = List.Find(Function(x) x.Name = CStr(Index))
                    If s Is Nothing Then Throw New COMException("Slide not found: " & CStr(Index))
                    Return s
                End If
                Return ItemAt(List, CInt(Index))
            End Get
        End Property

        ''' <summary>The slides given by one index, or an array of indices; all without one.</summary>
        Public Function Range(Optional Index As Object = Nothing) As SlideRange
            If Index Is Nothing Then Return New SlideRange(List)
            If TypeOf Index Is Array Then Return New SlideRange(CType(Index, Array).Cast(Of Object).Select(Function(i) Item(i)))
            Return New SlideRange({Item(Index)})
        End Function

        Public Function FindBySlideID(SlideID As Integer) As Slide
            Dim s = List.Find(Function(x) x.SlideID = SlideID)
            If s Is Nothing Then Throw New COMException("No slide with id " & SlideID)
            Return s
        End Function

        ''' <summary>Adds an empty slide at Index.</summary>
        Public Function Add(Index As Integer, Layout As Integer) As Slide
            ' Layout is ignored in this stub, so the slide is empty with no placeholders, where
            ' PowerPoint lays the slide out and adds that layout's placeholders.
            Dim s As New Slide(pres) With {.Design = pres.Designs.Item(1)}
            Insert(s, Index)
            Return s
        End Function

        Public Function AddSlide(Index As Integer, pCustomLayout As CustomLayout) As Slide
            ' The custom layout is ignored as well, and the 12 passed on has no effect because Add
            ' ignores its Layout.
            Return Add(Index, 12)
        End Function

        ''' <summary>Pastes a slide copied with Slide.Copy at Index (-1: after the last slide).</summary>
        Public Function Paste(Optional Index As Integer = -1) As SlideRange
            Dim e = StandInClipboard.Content
            If e Is Nothing OrElse e.Name <> "slide" Then Throw New COMException("The clipboard holds no slide.")
            Dim s = PresentationFile.ReadSlide(pres, e, keepId:=False)
            Insert(s, If(Index < 1, List.Count + 1, Index))
            Return New SlideRange({s})
        End Function

        ''' <summary>Inserts slides SlideStart..SlideEnd of a saved presentation after slide Index
        ''' (0 = at the start); returns how many were inserted.</summary>
        Public Function InsertFromFile(FileName As String, Index As Integer, Optional SlideStart As Integer = 1, Optional SlideEnd As Integer = -1) As Integer
            Dim source As New Presentation(pres.Application, IO.Path.GetFileName(FileName), MsoTriState.msoFalse)
            PresentationFile.Load(source, IO.Path.GetFullPath(FileName))
            If SlideEnd < 0 Then SlideEnd = source.Slides.Count
            Dim inserted As Integer = 0
            For i As Integer = SlideStart To Math.Min(SlideEnd, source.Slides.Count)
                Insert(source.Slides.List(i - 1).CopyTo(pres), Index + inserted + 1)
                inserted += 1
            Next
            Return inserted
        End Function

        Friend Sub Insert(s As Slide, index As Integer)
            List.Insert(Math.Max(0, Math.Min(index - 1, List.Count)), s)
            pres.Saved = MsoTriState.msoFalse
        End Sub
    End Class

    ''' <summary>Some slides; acts for its first slide where a single slide is meant.</summary>
    Public Class SlideRange
        Inherits StandInCollection(Of Slide)

        Friend Sub New(slides As IEnumerable(Of Slide))
            MyBase.New(slides.ToList())
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Slide
            Get
                Return ItemAt(List, CInt(Index))
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return Item(1).Shapes
            End Get
        End Property

        Public ReadOnly Property Tags As Tags
            Get
                Return Item(1).Tags
            End Get
        End Property

        Public ReadOnly Property SlideID As Integer
            Get
                Return Item(1).SlideID
            End Get
        End Property

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return Item(1).SlideIndex
            End Get
        End Property

        Public Sub Delete()
            For Each s In List
                s.Delete()
            Next
        End Sub
    End Class

    Public Class SlideShowTransition
        Public Property Hidden As MsoTriState = MsoTriState.msoFalse
    End Class

    Public Class Slide
        Private ReadOnly pres As Presentation
        Friend SectionName As String
        Friend NotesSlide As Slide
        Friend NextShapeId As Integer = 2

        ''' <summary>A slide of the presentation (not yet in its list), with the id given or a new SlideID.</summary>
        Friend Sub New(pres As Presentation, Optional isNotesPage As Boolean = False, Optional id As Integer = 0)
            Me.pres = pres
            Shapes = New Shapes(Me)
            If Not isNotesPage Then
                SlideID = If(id > 0, id, pres.NextSlideId)
                pres.NextSlideId = Math.Max(pres.NextSlideId, SlideID) + 1
                Name = "Slide" & SlideID
                NotesSlide = New Slide(pres, True)
            End If
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return pres.Application
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return pres
            End Get
        End Property

        Public ReadOnly Property SlideID As Integer
        Public Property Name As String
        Public ReadOnly Property Shapes As Shapes
        Public ReadOnly Property Tags As New Tags
        Public Property Design As Design
        Public ReadOnly Property SlideShowTransition As New SlideShowTransition

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return pres.Slides.List.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property SlideNumber As Integer
            Get
                Return SlideIndex
            End Get
        End Property

        Public ReadOnly Property NotesPage As SlideRange
            Get
                Return New SlideRange({NotesSlide})
            End Get
        End Property

        Public Sub Delete()
            Dim list = pres.Slides.List
            Dim i As Integer = list.IndexOf(Me)
            ' A section that starts here moves on to the next slide.
            If SectionName IsNot Nothing AndAlso i >= 0 AndAlso i + 1 < list.Count AndAlso list(i + 1).SectionName Is Nothing Then list(i + 1).SectionName = SectionName
            ' Sections exist in this stub only as names on their first slides. When this slide
            ' starts a section and is the last slide, or the next slide starts its own section,
            ' the section goes with it. PowerPoint keeps the empty section.
            list.Remove(Me)
            pres.Saved = MsoTriState.msoFalse
        End Sub

        ''' <summary>Moves the slide to the 1-based position.</summary>
        Public Sub MoveTo(toPos As Integer)
            pres.Slides.List.Remove(Me)
            pres.Slides.Insert(Me, toPos)
        End Sub

        ''' <summary>A copy right after this slide, with its own SlideID.</summary>
        Public Function Duplicate() As SlideRange
            Dim copy As Slide = CopyTo(pres)
            copy.SectionName = Nothing
            pres.Slides.Insert(copy, SlideIndex + 1)
            Return New SlideRange({copy})
        End Function

        ''' <summary>Onto the stand-in's own clipboard (the system clipboard is not used).</summary>
        Public Sub Copy()
            ' Pasting reads this element back, so the pasted slide loses what the file format does
            ' not hold, as CopyTo does.
            StandInClipboard.Content = PresentationFile.SlideElement(Me)
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, where PowerPoint selects the slide in the active window.
        ''' </summary>
        Public Sub [Select]()
        End Sub

        ''' <summary>No renderer here: writes a plain placeholder image of the given size.</summary>
        Public Sub Export(FileName As String, FilterName As String, Optional ScaleWidth As Integer = 0, Optional ScaleHeight As Integer = 0)
            PresentationFile.WritePlaceholderImage(FileName, FilterName, If(ScaleWidth > 0, ScaleWidth, CInt(pres.PageSetup.SlideWidth)), If(ScaleHeight > 0, ScaleHeight, CInt(pres.PageSetup.SlideHeight)))
        End Sub

        ''' <summary>A deep copy for the target presentation (through the file format's element).</summary>
        Friend Function CopyTo(target As Presentation) As Slide
            ' The copy passes through SlideElement, so it drops what the file format does not
            ' hold, such as fills, lines, paragraph formats and table cell text. PowerPoint's
            ' Duplicate and InsertFromFile copy all of the slide.
            Return PresentationFile.ReadSlide(target, PresentationFile.SlideElement(Me), keepId:=False)
        End Function
    End Class

    ''' <summary>The stand-in's clipboard for Copy/Paste of shapes and slides, and the format
    ''' painter's shape (the system clipboard is not used).</summary>
    Friend Module StandInClipboard
        Friend Content As XElement
        Friend Format As Shape
    End Module

    ''' <summary>The shapes of a slide (or notes page), by 1-based index or by name, in z-order.</summary>
    Public Class Shapes
        Inherits StandInCollection(Of Shape)
        Private ReadOnly slide As Slide

        Friend Sub New(slide As Slide)
            MyBase.New(loopOverCopy:=True)
            Me.slide = slide
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return slide
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Shape
            Get
                If TypeOf Index Is String Then
                    Dim s = List.Find(Function(x) x.Name = CStr(Index))
                    If s Is Nothing Then Throw New COMException("The item with the specified name wasn't found: " & CStr(Index))
                    Return s
                End If
                Return ItemAt(List, CInt(Index))
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return slide.Application
            End Get
        End Property

        Public Function AddChart(Optional Type As XlChartType = XlChartType.xlColumnClustered, Optional Left As Single = 0, Optional Top As Single = 0, Optional Width As Single = 480, Optional Height As Single = 270) As Shape
            Dim s = Add(MsoShapeType.msoChart, Left, Top, Width, Height)
            s.Chart = New Chart With {.ChartType = Type}
            s.Name = "Chart " & s.Id
            Return s
        End Function

        ''' <summary>A picture shape for the file, which it keeps by its full path; the picture
        ''' itself is not kept.</summary>
        Public Function AddPicture(FileName As String, LinkToFile As MsoTriState, SaveWithDocument As MsoTriState, Left As Single, Top As Single, Optional Width As Single = -1, Optional Height As Single = -1) As Shape
            If Not IO.File.Exists(FileName) Then Throw New COMException("Picture not found: " & FileName)
            ' A width or height of -1 gives 100 points in this stub, where PowerPoint uses the
            ' picture's own size. LinkToFile and SaveWithDocument are ignored.
            Dim s = Add(MsoShapeType.msoPicture, Left, Top, If(Width < 0, 100, Width), If(Height < 0, 100, Height))
            s.Name = "Picture " & s.Id
            s.PictureFile = IO.Path.GetFullPath(FileName)
            Return s
        End Function

        Public Function AddPicture2(FileName As String, LinkToFile As MsoTriState, SaveWithDocument As MsoTriState, Left As Single, Top As Single, Optional Width As Single = -1, Optional Height As Single = -1, Optional compress As MsoPictureCompress = MsoPictureCompress.msoPictureCompressDocDefault) As Shape
            ' compress is ignored in this stub.
            Return AddPicture(FileName, LinkToFile, SaveWithDocument, Left, Top, Width, Height)
        End Function

        ''' <summary>Pastes a shape copied with Shape.Copy (the stand-in's own clipboard).</summary>
        Public Function Paste() As ShapeRange
            Dim e = StandInClipboard.Content
            If e Is Nothing OrElse e.Name <> "shape" Then Throw New COMException("The clipboard holds no shape.")
            Return New ShapeRange({PresentationFile.ReadShape(e, Me, keepId:=False)})
        End Function

        Public ReadOnly Property Placeholders As Placeholders
            Get
                Return New Placeholders(List.Where(Function(s) s.Type = MsoShapeType.msoPlaceholder))
            End Get
        End Property

        Friend Function Add(type As MsoShapeType, left As Single, top As Single, width As Single, height As Single, Optional id As Integer = 0) As Shape
            If id = 0 Then id = slide.NextShapeId
            slide.NextShapeId = Math.Max(slide.NextShapeId, id + 1)
            Dim s As New Shape(slide, id) With {.Type = type, .Left = left, .Top = top, .Width = width, .Height = height}
            s.Name = If(type = MsoShapeType.msoTextBox, "TextBox ", "Shape ") & id
            List.Add(s)
            Return s
        End Function

        Public Function AddTextbox(Orientation As MsoTextOrientation, Left As Single, Top As Single, Width As Single, Height As Single) As Shape
            ' Orientation is ignored in this stub, so the text box keeps no text direction.
            Return Add(MsoShapeType.msoTextBox, Left, Top, Width, Height)
        End Function

        Public Function AddShape(Type As MsoAutoShapeType, Left As Single, Top As Single, Width As Single, Height As Single) As Shape
            ' The autoshape type is not kept in this stub, so every autoshape is alike, where
            ' PowerPoint draws the shape asked for.
            Return Add(MsoShapeType.msoAutoShape, Left, Top, Width, Height)
        End Function

        ''' <summary>A placeholder of the type; -1 for a position or size takes the slide's.</summary>
        Public Function AddPlaceholder(Type As PpPlaceholderType, Optional Left As Single = -1, Optional Top As Single = -1, Optional Width As Single = -1, Optional Height As Single = -1) As Shape
            Dim s = Add(MsoShapeType.msoPlaceholder, Math.Max(Left, 0), Math.Max(Top, 0), If(Width < 0, 960, Width), If(Height < 0, 540, Height))
            s.PlaceholderType = Type
            s.Name = "Placeholder " & s.Id
            Return s
        End Function
    End Class

    Public Class Placeholders
        Inherits StandInCollection(Of Shape)

        Friend Sub New(shapes As IEnumerable(Of Shape))
            MyBase.New(shapes.ToList())
        End Sub

        Default Public ReadOnly Property Item(Index As Integer) As Shape
            Get
                Return ItemAt(List, Index)
            End Get
        End Property
    End Class

    Public Class PlaceholderFormat
        Public Property Type As PpPlaceholderType
        Public Property Name As String = ""
    End Class

    Public Class Shape
        Private ReadOnly slide As Slide
        Friend Text As New TextStore
        Friend PlaceholderType As PpPlaceholderType
        Friend ReadOnly Paragraph As New ParagraphFormat

        Friend Sub New(slide As Slide, id As Integer)
            Me.slide = slide
            Me.Id = id
            Text.Geometry = Function() {Left, Top, Width, If(WordWrapValue = MsoTriState.msoTrue, 1, 0)}
        End Sub

        ''' <summary>No window here: the selection is not kept.</summary>
        Public Sub [Select](Optional Replace As MsoTriState = MsoTriState.msoTrue)
        End Sub

        Public ReadOnly Property Id As Integer
        Public Property Name As String
        Public Property Type As MsoShapeType
        Public Property Left As Single
        Public Property Top As Single
        Private widthValue, heightValue As Single
        Public Property Rotation As Single
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property Title As String = ""
        Public ReadOnly Property Tags As New Tags
        Public Property LockAspectRatio As MsoTriState = MsoTriState.msoFalse
        Public Property HasSmartArt As MsoTriState = MsoTriState.msoFalse
        Public Property HasDiagram As MsoTriState = MsoTriState.msoFalse
        Public ReadOnly Property Fill As New FillFormat
        Public ReadOnly Property Line As New LineFormat
        Public ReadOnly Property LinkFormat As New LinkFormat(Me)
        Public ReadOnly Property PictureFormat As New PictureFormat
        ''' <summary>A picture's file (the picture itself is not kept).</summary>
        Friend PictureFile As String

        ''' <summary>With the aspect ratio locked, setting the width sets the height in proportion, and the other way round.</summary>
        Public Property Width As Single
            Get
                Return widthValue
            End Get
            Set(value As Single)
                If LockAspectRatio = MsoTriState.msoTrue AndAlso widthValue > 0 Then heightValue *= value / widthValue
                widthValue = value
            End Set
        End Property

        Public Property Height As Single
            Get
                Return heightValue
            End Get
            Set(value As Single)
                If LockAspectRatio = MsoTriState.msoTrue AndAlso heightValue > 0 Then widthValue *= value / heightValue
                heightValue = value
            End Set
        End Property
        ''' <summary>The chart of a chart shape (Nothing otherwise).</summary>
        Public Property Chart As Chart
        Private ReadOnly actions As New Dictionary(Of PpMouseActivation, ActionSetting)

        Public ReadOnly Property ActionSettings(Index As PpMouseActivation) As ActionSetting
            Get
                If Not actions.ContainsKey(Index) Then actions(Index) = New ActionSetting
                Return actions(Index)
            End Get
        End Property

        ''' <summary>Scales the width, keeping the left, middle or right edge in place.</summary>
        Public Sub ScaleWidth(Factor As Single, RelativeToOriginalSize As MsoTriState, Optional fScale As MsoScaleFrom = MsoScaleFrom.msoScaleFromTopLeft)
            Dim newWidth As Single = Width * Factor
            ' RelativeToOriginalSize is ignored in this stub, and the factor always applies to the
            ' current width. With msoTrue, PowerPoint scales a picture from its original size.
            Left -= (newWidth - Width) * CInt(fScale) / 2
            Width = newWidth
        End Sub

        ''' <summary>Scales the height, keeping the top, middle or bottom edge in place.</summary>
        Public Sub ScaleHeight(Factor As Single, RelativeToOriginalSize As MsoTriState, Optional fScale As MsoScaleFrom = MsoScaleFrom.msoScaleFromTopLeft)
            Dim newHeight As Single = Height * Factor
            ' RelativeToOriginalSize is ignored here too, and the factor always applies to the
            ' current height.
            Top -= (newHeight - Height) * CInt(fScale) / 2
            Height = newHeight
        End Sub

        ''' <summary>Onto the stand-in's own clipboard (the system clipboard is not used).</summary>
        Public Sub Copy()
            ' The shape is held as its file-format element, so a paste loses fills, lines,
            ' paragraph format, table cell text and the rest that the format does not hold.
            ' PowerPoint's clipboard keeps the whole shape. A later Slide.Copy replaces it.
            StandInClipboard.Content = PresentationFile.ShapeElement(Me)
        End Sub

        ''' <summary>Picks up fill and line for Apply, as the format painter.</summary>
        Public Sub PickUp()
            ' The shape itself is held, not its formatting, so Apply reads the fill and line as
            ' they are when Apply runs. PowerPoint keeps the formatting as it was at PickUp.
            StandInClipboard.Format = Me
        End Sub

        Public Sub Apply()
            Dim source As Shape = StandInClipboard.Format
            If source Is Nothing Then Throw New COMException("No format picked up.")
            ' Only fill colour and visibility, and line colour, visibility and weight, are copied
            ' in this stub, where PowerPoint applies all of the picked-up formatting.
            Fill.ForeColor.RGB = source.Fill.ForeColor.RGB : Fill.Visible = source.Fill.Visible
            Line.ForeColor.RGB = source.Line.ForeColor.RGB : Line.Visible = source.Line.Visible : Line.Weight = source.Line.Weight
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return slide
            End Get
        End Property

        Public ReadOnly Property HasTextFrame As MsoTriState
            Get
                Return If(Type = MsoShapeType.msoTextBox OrElse Type = MsoShapeType.msoAutoShape OrElse Type = MsoShapeType.msoPlaceholder, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property HasChart As MsoTriState
            Get
                Return If(Type = MsoShapeType.msoChart, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property HasTable As MsoTriState
            Get
                Return If(Type = MsoShapeType.msoTable, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property PlaceholderFormat As PlaceholderFormat
            Get
                If Type <> MsoShapeType.msoPlaceholder Then Throw New COMException("This shape is not a placeholder.")
                Return New PlaceholderFormat With {.Type = PlaceholderType}
            End Get
        End Property

        ''' <summary>The table of a table shape (Nothing otherwise).</summary>
        Public Property Table As Table

        Public ReadOnly Property TextFrame As TextFrame
            Get
                Return New TextFrame(Me)
            End Get
        End Property

        Public ReadOnly Property TextFrame2 As TextFrame2
            Get
                Return New TextFrame2(Me)
            End Get
        End Property

        Friend WordWrapValue As MsoTriState = MsoTriState.msoTrue
        Friend AutoSizeValue As MsoAutoSize = MsoAutoSize.msoAutoSizeNone
        Friend VerticalAnchorValue As MsoVerticalAnchor = MsoVerticalAnchor.msoAnchorTop

        ''' <summary>1-based position in the slide's z-order (1 = back).</summary>
        Public ReadOnly Property ZOrderPosition As Integer
            Get
                Return slide.Shapes.List.IndexOf(Me) + 1
            End Get
        End Property

        Public Sub ZOrder(ZOrderCmd As MsoZOrderCmd)
            Dim list = slide.Shapes.List
            Dim i As Integer = list.IndexOf(Me)
            Dim target As Integer = i
            Select Case ZOrderCmd
                Case MsoZOrderCmd.msoBringToFront : target = list.Count - 1
                Case MsoZOrderCmd.msoSendToBack : target = 0
                Case MsoZOrderCmd.msoBringForward : target = Math.Min(i + 1, list.Count - 1)
                Case MsoZOrderCmd.msoSendBackward : target = Math.Max(i - 1, 0)
            End Select
            list.RemoveAt(i)
            list.Insert(target, Me)
        End Sub

        Public Sub Delete()
            slide.Shapes.List.Remove(Me)
        End Sub
    End Class

    ''' <summary>What TextFrame and TextFrame2 share: whether their shape holds text, and its wrapping.</summary>
    Public MustInherit Class TextFrameBase
        Protected ReadOnly shape As Shape

        Friend Sub New(shape As Shape)
            Me.shape = shape
        End Sub

        Public ReadOnly Property HasText As MsoTriState
            Get
                Return If(shape.Text.Text.Length > 0, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public Property WordWrap As MsoTriState
            Get
                Return shape.WordWrapValue
            End Get
            Set(value As MsoTriState)
                shape.WordWrapValue = value
            End Set
        End Property
    End Class

    ''' <summary>The text frame of a shape (PowerPoint text model).</summary>
    Public Class TextFrame
        Inherits TextFrameBase

        Friend Sub New(shape As Shape)
            MyBase.New(shape)
        End Sub

        Public ReadOnly Property TextRange As TextRange
            Get
                Return New TextRange(shape, 0, shape.Text.Text.Length, 1, -1)
            End Get
        End Property

        Public Property VerticalAnchor As MsoVerticalAnchor
            Get
                Return shape.VerticalAnchorValue
            End Get
            Set(value As MsoVerticalAnchor)
                shape.VerticalAnchorValue = value
            End Set
        End Property
    End Class

    ''' <summary>The text frame of a shape (Office text model); TextRange is an Office TextRange2.</summary>
    Public Class TextFrame2
        Inherits TextFrameBase

        Friend Sub New(shape As Shape)
            MyBase.New(shape)
        End Sub

        Public ReadOnly Property TextRange As TextRange2
            Get
                Return New TextRange2(shape.Text, 0, shape.Text.Text.Length, 1, -1)
            End Get
        End Property

        Public Property AutoSize As MsoAutoSize
            Get
                Return shape.AutoSizeValue
            End Get
            Set(value As MsoAutoSize)
                shape.AutoSizeValue = value
            End Set
        End Property
    End Class

    ''' <summary>A part of a shape's text (PowerPoint text model).</summary>
    Public Class TextRange
        Inherits TextRangePart
        Private ReadOnly shape As Shape

        Friend Sub New(shape As Shape, parentStart As Integer, parentLength As Integer, start As Integer, length As Integer)
            Me.shape = shape
            SetPart(shape.Text, parentStart, parentLength, start, length)
        End Sub

        Public Function Characters(Optional Start As Integer = -1, Optional Length As Integer = -1) As TextRange
            Return New TextRange(shape, PartStart, PartLength, Start, Length)
        End Function

        Public ReadOnly Property Font As Font
            Get
                Dim f As New Font
                f.SetPart(Store, PartStart, PartLength, 1, -1)
                Return f
            End Get
        End Property

        ''' <summary>The paragraphs from Start (1-based, -1 for all) as one range.</summary>
        Public Function Paragraphs(Optional Start As Integer = -1, Optional Length As Integer = -1) As TextRange
            Dim starts As New List(Of Integer) From {0}
            For i As Integer = 0 To PartText.Length - 1
                If PartText(i) = vbCr(0) Then starts.Add(i + 1)
            Next
            If Start < 1 Then Return Characters()
            If Start > starts.Count Then Return Characters(PartLength + 1, 0)
            Dim last As Integer = If(Length < 0, starts.Count, Math.Min(starts.Count, Start + Length - 1))
            Dim endChar As Integer = If(last < starts.Count, starts(last), PartLength)
            Return Characters(starts(Start - 1) + 1, endChar - starts(Start - 1))
        End Function

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                ' In this stub a shape has one paragraph format, shared by every paragraph and
                ' every range of its text, where PowerPoint keeps a format for each paragraph.
                Return shape.Paragraph
            End Get
        End Property
    End Class

    ''' <summary>Font of a part of a text (PowerPoint text model).</summary>
    Public Class Font
        Inherits FontPart

        ''' <summary>Of mixed sizes the first character's is read.</summary>
        Public Property Size As Single
            Get
                Return CSng(If(Store.ReadFormat(PartStart, PartLength, Function(f) f.Size), Store.FormatsOf(PartStart, PartLength)(0).Size))
            End Get
            Set(value As Single)
                Store.WriteFormat(PartStart, PartLength, Sub(f) f.Size = value)
            End Set
        End Property

        Public Property Underline As MsoTriState
            Get
                Return Tri(Store.ReadFormat(PartStart, PartLength, Function(f) f.Underline))
            End Get
            Set(value As MsoTriState)
                Store.WriteFormat(PartStart, PartLength, Sub(f) f.Underline = IsTrue(value))
            End Set
        End Property

        Public Property Subscript As MsoTriState
            Get
                Return Tri(Store.ReadFormat(PartStart, PartLength, Function(f) f.Subscript))
            End Get
            Set(value As MsoTriState)
                Store.WriteFormat(PartStart, PartLength, Sub(f) f.Subscript = IsTrue(value))
            End Set
        End Property

        Public Property Superscript As MsoTriState
            Get
                Return Tri(Store.ReadFormat(PartStart, PartLength, Function(f) f.Superscript))
            End Get
            Set(value As MsoTriState)
                Store.WriteFormat(PartStart, PartLength, Sub(f) f.Superscript = IsTrue(value))
            End Set
        End Property

        Public Property Shadow As MsoTriState
            Get
                Return Tri(Store.ReadFormat(PartStart, PartLength, Function(f) f.Shadow))
            End Get
            Set(value As MsoTriState)
                Store.WriteFormat(PartStart, PartLength, Sub(f) f.Shadow = IsTrue(value))
            End Set
        End Property

        Public ReadOnly Property Color As ColorFormat
            Get
                Return New ColorFormat(Function() CInt(If(Store.ReadFormat(PartStart, PartLength, Function(f) f.Color), 0)),
                                       Sub(v) Store.WriteFormat(PartStart, PartLength, Sub(f) f.Color = v))
            End Get
        End Property
    End Class

    ''' <summary>A table: rows of cells, each cell holding a text shape.</summary>
    Public Class Table
        Friend ReadOnly CellRows As New List(Of List(Of Cell))
        Private ReadOnly owner As Shape
        Private columnsWithoutRows As Integer

        Friend Sub New(owner As Shape, rowCount As Integer, columnCount As Integer)
            Me.owner = owner
            For c As Integer = 1 To columnCount
                AddColumn()
            Next
            For r As Integer = 1 To rowCount
                AddRow()
            Next
        End Sub

        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(Me)
            End Get
        End Property

        Public ReadOnly Property Columns As Columns
            Get
                Return New Columns(Me)
            End Get
        End Property

        Public Function Cell(Row As Integer, Column As Integer) As Cell
            Return ItemAt(ItemAt(CellRows, Row), Column)
        End Function

        Friend ReadOnly Property ColumnCount As Integer
            Get
                Return If(CellRows.Count = 0, columnsWithoutRows, CellRows(0).Count)
            End Get
        End Property

        Friend Sub AddRow()
            Dim row As New List(Of Cell)
            For c As Integer = 1 To ColumnCount
                row.Add(New Cell(owner))
            Next
            CellRows.Add(row)
        End Sub

        Friend Sub AddColumn()
            If CellRows.Count = 0 Then columnsWithoutRows += 1
            For Each row In CellRows
                row.Add(New Cell(owner))
            Next
        End Sub
    End Class

    Public Class Cell
        Friend Sub New(owner As Shape)
            Shape = New Shape(CType(owner.Parent, Slide), 0) With {.Type = MsoShapeType.msoTextBox}
        End Sub

        Public ReadOnly Property Shape As Shape
        Public ReadOnly Property Borders As New Borders
    End Class

    Public Class Rows
        Private ReadOnly table As Table

        Friend Sub New(table As Table)
            Me.table = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return table.CellRows.Count
            End Get
        End Property

        Public Sub Add()
            table.AddRow()
        End Sub

        Default Public ReadOnly Property Item(Index As Integer) As Row
            Get
                Dim cells = ItemAt(table.CellRows, Index)
                Return New Row With {.Remover = Sub() table.CellRows.Remove(cells)}
            End Get
        End Property
    End Class

    Public Class Row
        Friend Remover As Action

        Public Sub Delete()
            Remover.Invoke()
        End Sub
    End Class

    Public Class Column
        Friend Remover As Action

        Public Sub Delete()
            Remover.Invoke()
        End Sub
    End Class

    Public Class Columns
        Private ReadOnly table As Table

        Friend Sub New(table As Table)
            Me.table = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return table.ColumnCount
            End Get
        End Property

        Public Sub Add()
            table.AddColumn()
        End Sub

        Default Public ReadOnly Property Item(Index As Integer) As Column
            Get
                If Index < 1 OrElse Index > Count Then Throw New COMException("Index out of range: " & Index)
                Return New Column With {.Remover = Sub() table.CellRows.ForEach(Sub(r) r.RemoveAt(Index - 1))}
            End Get
        End Property
    End Class

    ''' <summary>A PowerPoint add-in (.ppam) as the host lists it.</summary>
    Public Class AddIn
        Public Property Name As String
        Public Property FullName As String
        Public Property Loaded As MsoTriState
    End Class

    Public Class AddIns
        Inherits StandInCollection(Of AddIn)

        Default Public ReadOnly Property Item(Index As Object) As AddIn
            Get
                If TypeOf Index Is String Then
                    Dim a = List.Find(Function(x) x.Name = CStr(Index))
                    If a Is Nothing Then Throw New COMException("Add-in not found: " & CStr(Index))
                    Return a
                End If
                Return ItemAt(List, CInt(Index))
            End Get
        End Property
    End Class

End Namespace
