' Stand-in for the Office core object model (Microsoft.Office.Core), shared by the Excel and
' PowerPoint stand-ins: no Office here. Only what the project's code calls; enum values are the
' documented Office values. Text is kept in a TextStore (characters with their formatting) that
' the PowerPoint and Office text ranges view.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
        msoCTrue = 1
        msoTriStateMixed = -2
    End Enum

    Public Enum MsoAutoSize
        msoAutoSizeNone = 0
    End Enum

    Public Enum MsoAutoShapeType
        msoShapeRectangle = 1
    End Enum

    Public Enum MsoShapeType
        msoAutoShape = 1
        msoChart = 3
        msoPicture = 13
        msoPlaceholder = 14
        msoTextBox = 17
        msoTable = 19
    End Enum

    Public Enum MsoZOrderCmd
        msoBringToFront = 0
        msoSendToBack = 1
        msoBringForward = 2
        msoSendBackward = 3
    End Enum

    Public Enum MsoTextOrientation
        msoTextOrientationHorizontal = 1
    End Enum

    Public Enum MsoVerticalAnchor
        msoAnchorTop = 1
        msoAnchorMiddle = 3
        msoAnchorBottom = 4
    End Enum

    Public Enum MsoLineDashStyle
        msoLineSolid = 1
        msoLineRoundDot = 3
        msoLineDash = 4
        msoLineDashDot = 5
        msoLineDashDotDot = 6
        msoLineLongDashDot = 8
        msoLineSysDashDot = 12
    End Enum

    Public Enum MsoGradientStyle
        msoGradientHorizontal = 1
        msoGradientFromCorner = 5
        msoGradientFromCenter = 7
    End Enum

    Public Enum MsoLineStyle
        msoLineSingle = 1
        msoLineThinThin = 2
    End Enum

    Public Enum XlChartType
        xlColumnClustered = 51
        xlWaterfall = 119
    End Enum

    Public Enum MsoScaleFrom
        msoScaleFromTopLeft = 0
        msoScaleFromMiddle = 1
        msoScaleFromBottomRight = 2
    End Enum

    Public Enum MsoPictureCompress
        msoPictureCompressDocDefault = -1
        msoPictureCompressTrue = 1
    End Enum

    Public Enum XlAxisGroup
        xlPrimary = 1
        xlSecondary = 2
    End Enum

    Public Class GradientStop
        Public Property Color As New ColorFormat
        Public Property Position As Single
    End Class

    Friend Module StandInItems
        ''' <summary>The item at a 1-based index, as the PowerPoint and Office collections look it up.</summary>
        Friend Function ItemAt(Of T)(items As IList(Of T), index As Integer) As T
            If index < 1 OrElse index > items.Count Then Throw New COMException("Index out of range: " & index)
            Return items(index - 1)
        End Function
    End Module

    ''' <summary>What the stand-ins' collections share: Count and For Each over their items (the
    ''' stand-in's own base class; each collection keeps its own Item).</summary>
    Public MustInherit Class StandInCollection(Of T)
        Implements IEnumerable
        ''' <summary>The items: a list of the collection's own, or the one its owner hands in.</summary>
        Friend ReadOnly List As List(Of T)
        Private ReadOnly loopOverCopy As Boolean

        ''' <param name="loopOverCopy">For Each runs over a copy, so the loop may close or delete items.</param>
        Friend Sub New(Optional list As List(Of T) = Nothing, Optional loopOverCopy As Boolean = False)
            Me.List = If(list, New List(Of T))
            Me.loopOverCopy = loopOverCopy
        End Sub

        ''' <summary>The items in order; a collection that reads its source afresh on each use overrides it.</summary>
        Friend Overridable Function All() As IList(Of T)
            Return List
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return If(loopOverCopy, All().ToList, All()).GetEnumerator()
        End Function
    End Class

    Public Class GradientStops
        Inherits StandInCollection(Of GradientStop)

        Default Public ReadOnly Property Item(Index As Integer) As GradientStop
            Get
                Return ItemAt(List, Index)
            End Get
        End Property

        Public Sub Insert(RGB As Integer, Position As Single)
            Dim s As New GradientStop With {.Position = Position}
            s.Color.RGB = RGB
            List.Add(s)
        End Sub

        Public Sub Delete(Optional Index As Integer = -1)
            List.RemoveAt(If(Index < 1, List.Count, Index) - 1)
        End Sub
    End Class

    ''' <summary>A COM add-in as the host lists it: ProgId, connection state, automation object.</summary>
    Public Class COMAddIn
        Public Property ProgId As String
        Public Property Description As String
        Public Property Connect As Boolean
        Public Property [Object] As Object
    End Class

    Public Class COMAddIns
        Inherits StandInCollection(Of COMAddIn)

        ''' <summary>By 1-based index or by ProgId, as the host's collection.</summary>
        Default Public ReadOnly Property Item(Index As Object) As COMAddIn
            Get
                If TypeOf Index Is String Then
                    Dim found = List.Find(Function(a) String.Equals(a.ProgId, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("COM add-in not found: " & CStr(Index))
                    Return found
                End If
                Return ItemAt(List, CInt(Index))
            End Get
        End Property

        Public Sub Update()
        End Sub
    End Class

    ''' <summary>Formatting of one character.</summary>
    Friend Class CharFormat
        Public Name As String = "Calibri"
        Public Size As Single = 18
        Public Bold, Italic, Underline, Subscript, Superscript, Strike, Shadow As Boolean
        Public Color As Integer

        Public Function Clone() As CharFormat
            Return CType(MemberwiseClone(), CharFormat)
        End Function

        Public Function SameAs(o As CharFormat) As Boolean
            Return Name = o.Name AndAlso Size = o.Size AndAlso Bold = o.Bold AndAlso Italic = o.Italic AndAlso Underline = o.Underline AndAlso
                Subscript = o.Subscript AndAlso Superscript = o.Superscript AndAlso Strike = o.Strike AndAlso Shadow = o.Shadow AndAlso Color = o.Color
        End Function
    End Class

    ''' <summary>The text of a text frame: its characters, each with its formatting.</summary>
    Friend Class TextStore
        Public Text As String = ""
        Public Formats As New List(Of CharFormat)
        ''' <summary>Formatting of an empty frame, and of text typed into it.</summary>
        Public BaseFormat As New CharFormat
        ''' <summary>The frame's shape: left, top, width, and 1 when text wraps.</summary>
        Public Geometry As Func(Of Single()) = Function() {0, 0, 0, 0}

        ''' <summary>Replaces length characters from start (0-based); the new text takes the
        ''' formatting of the first replaced character, else of the one before, else the base.</summary>
        Public Sub Replace(start As Integer, length As Integer, newText As String)
            If newText Is Nothing Then newText = ""
            Dim f As CharFormat = If(start < Formats.Count, Formats(start), If(start > 0, Formats(start - 1), BaseFormat))
            Text = Text.Substring(0, start) & newText & Text.Substring(start + length)
            Formats.RemoveRange(start, length)
            For i As Integer = 1 To newText.Length
                Formats.Insert(start, f.Clone())
            Next
        End Sub

        ''' <summary>The formats of a part; the base format stands in for an empty text.</summary>
        Public Function FormatsOf(start As Integer, length As Integer) As List(Of CharFormat)
            If Formats.Count = 0 Then Return New List(Of CharFormat) From {BaseFormat}
            If length = 0 Then Return New List(Of CharFormat) From {Formats(Math.Min(start, Formats.Count - 1))}
            Return Formats.GetRange(start, length)
        End Function

        ''' <summary>Reads one formatting value over a part: the common value, or Nothing when mixed.</summary>
        Public Function ReadFormat(Of T)(start As Integer, length As Integer, getter As Func(Of CharFormat, T)) As Object
            Dim values = FormatsOf(start, length).Select(getter).Distinct().ToList()
            If values.Count = 1 Then Return values(0)
            Return Nothing
        End Function

        Public Sub WriteFormat(start As Integer, length As Integer, setter As Action(Of CharFormat))
            For Each f In FormatsOf(start, length)
                setter(f)
            Next
            If start = 0 AndAlso length >= Text.Length AndAlso Formats.Count > 0 Then setter(BaseFormat)
        End Sub
    End Class

    ''' <summary>Shared by the PowerPoint and Office text ranges: a part of a TextStore.</summary>
    Public MustInherit Class TextPart
        Friend Store As TextStore
        Friend PartStart As Integer
        Friend PartLength As Integer

        ''' <summary>Start and Length as the object model counts them (1-based, -1 for all).</summary>
        Friend Sub SetPart(store As TextStore, parentStart As Integer, parentLength As Integer, start As Integer, length As Integer)
            Me.Store = store
            If start < 1 Then start = 1
            PartStart = Math.Min(parentStart + start - 1, parentStart + parentLength)
            Dim available As Integer = parentStart + parentLength - PartStart
            PartLength = If(length < 0, available, Math.Min(length, available))
        End Sub

        Friend Property PartText As String
            Get
                Return Store.Text.Substring(PartStart, PartLength)
            End Get
            Set(value As String)
                Store.Replace(PartStart, PartLength, value)
                PartLength = If(value, "").Length
            End Set
        End Property

        ''' <summary>The corners of the text's box, unrotated, from the frame's top left: characters
        ''' are taken half as wide as their font size and lines 1.2 sizes high, wrapped at the
        ''' frame's width when it wraps. No renderer measures here.</summary>
        Public Sub RotatedBounds(ByRef X1 As Single, ByRef Y1 As Single, ByRef X2 As Single, ByRef Y2 As Single, ByRef X3 As Single, ByRef Y3 As Single, ByRef X4 As Single, ByRef Y4 As Single)
            Dim frame As Single() = Store.Geometry()
            Dim width As Single = 0, height As Single = 0, lineStart As Integer = PartStart
            For Each line In PartText.Split({vbCr, vbLf, ChrW(11)}, StringSplitOptions.None)
                Dim size As Single = CSng(If(Store.ReadFormat(lineStart, line.Length, Function(f) f.Size), Store.BaseFormat.Size))
                Dim lineWidth As Single = line.Length * size / 2
                Dim rows As Integer = 1
                If frame(3) <> 0 AndAlso frame(2) > 0 AndAlso lineWidth > frame(2) Then
                    rows = CInt(Math.Ceiling(lineWidth / frame(2)))
                    lineWidth = frame(2)
                End If
                width = Math.Max(width, lineWidth)
                height += rows * size * 1.2F
                lineStart += line.Length + 1
            Next
            X1 = frame(0) : Y1 = frame(1)
            X2 = frame(0) + width : Y2 = frame(1)
            X3 = frame(0) + width : Y3 = frame(1) + height
            X4 = frame(0) : Y4 = frame(1) + height
        End Sub

        Friend Shared Function Tri(value As Object) As MsoTriState
            If value Is Nothing Then Return MsoTriState.msoTriStateMixed
            Return If(CBool(value), MsoTriState.msoTrue, MsoTriState.msoFalse)
        End Function

        Friend Shared Function IsTrue(value As Object) As Boolean
            ' Booleans, MsoTriState values and 1/-1 all count as true.
            Return value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso CInt(value) <> 0
        End Function
    End Class

    ''' <summary>A colour by its RGB value (red in the low byte, as Office counts it).</summary>
    Public Class ColorFormat
        Private ReadOnly getter As Func(Of Integer)
        Private ReadOnly setter As Action(Of Integer)
        Private own As Integer

        Public Sub New()
            getter = Function() own
            setter = Sub(v) own = v
        End Sub

        Friend Sub New(getter As Func(Of Integer), setter As Action(Of Integer))
            Me.getter = getter
            Me.setter = setter
        End Sub

        Public Property RGB As Integer
            Get
                Return getter()
            End Get
            Set(value As Integer)
                setter(value)
            End Set
        End Property

        Public Property TintAndShade As Single
        Public Property Brightness As Single
    End Class

    Public Class FillFormat
        Public Property ForeColor As New ColorFormat
        Public Property BackColor As New ColorFormat
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property Transparency As Single

        Public Sub Solid()
            Visible = MsoTriState.msoTrue
        End Sub
    End Class

    Public Class GlowFormat
        Public ReadOnly Property Color As New ColorFormat
        Public Property Transparency As Single
        Public Property Radius As Single
    End Class

    ''' <summary>What the PowerPoint and Office fonts of a text share: name, bold and italic.</summary>
    Public MustInherit Class FontPart
        Inherits TextPart

        Public Property Name As String
            Get
                Return CStr(Store.ReadFormat(PartStart, PartLength, Function(f) f.Name))
            End Get
            Set(value As String)
                Store.WriteFormat(PartStart, PartLength, Sub(f) f.Name = value)
            End Set
        End Property

        Public Property Bold As MsoTriState
            Get
                Return Tri(Store.ReadFormat(PartStart, PartLength, Function(f) f.Bold))
            End Get
            Set(value As MsoTriState)
                Store.WriteFormat(PartStart, PartLength, Sub(f) f.Bold = IsTrue(value))
            End Set
        End Property

        Public Property Italic As MsoTriState
            Get
                Return Tri(Store.ReadFormat(PartStart, PartLength, Function(f) f.Italic))
            End Get
            Set(value As MsoTriState)
                Store.WriteFormat(PartStart, PartLength, Sub(f) f.Italic = IsTrue(value))
            End Set
        End Property
    End Class

    ''' <summary>Font of a part of a text (Office text model).</summary>
    Public Class Font2
        Inherits FontPart

        Public Property Size As Single
            Get
                Return CSng(If(Store.ReadFormat(PartStart, PartLength, Function(f) f.Size), 0.0F))
            End Get
            Set(value As Single)
                Store.WriteFormat(PartStart, PartLength, Sub(f) f.Size = value)
            End Set
        End Property

        ''' <summary>Strike-through as the callers set it (True/False or a tri-state).</summary>
        Public Property StrikeThrough As Object
            Get
                Return Tri(Store.ReadFormat(PartStart, PartLength, Function(f) f.Strike))
            End Get
            Set(value As Object)
                Store.WriteFormat(PartStart, PartLength, Sub(f) f.Strike = IsTrue(value))
            End Set
        End Property

        Public ReadOnly Property Fill As FillFormat
            Get
                Dim result As New FillFormat
                result.ForeColor = New ColorFormat(Function() CInt(If(Store.ReadFormat(PartStart, PartLength, Function(f) f.Color), 0)),
                                                 Sub(v) Store.WriteFormat(PartStart, PartLength, Sub(f) f.Color = v))
                Return result
            End Get
        End Property
    End Class

    ''' <summary>What the PowerPoint and Office text ranges share: their text, start and length.</summary>
    Public MustInherit Class TextRangePart
        Inherits TextPart

        Public Property Text As String
            Get
                Return PartText
            End Get
            Set(value As String)
                PartText = value
            End Set
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return PartLength
            End Get
        End Property

        Public ReadOnly Property Start As Integer
            Get
                Return PartStart + 1
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return PartLength
            End Get
        End Property
    End Class

    ''' <summary>A part of a text (Office text model); TextRange(start, length) gives a sub-part.</summary>
    Public Class TextRange2
        Inherits TextRangePart

        Friend Sub New(store As TextStore, parentStart As Integer, parentLength As Integer, start As Integer, length As Integer)
            SetPart(store, parentStart, parentLength, start, length)
        End Sub

        Public ReadOnly Property Characters(Optional Start As Integer = -1, Optional Length As Integer = -1) As TextRange2
            Get
                Return New TextRange2(Store, PartStart, PartLength, Start, Length)
            End Get
        End Property

        ''' <summary>The characters from Start, as TextFrame2.TextRange(start, length) reads.</summary>
        Default Public ReadOnly Property Item(Start As Integer, Optional Length As Integer = -1) As TextRange2
            Get
                Return Characters(Start, Length)
            End Get
        End Property

        Public ReadOnly Property Font As Font2
            Get
                Dim f As New Font2
                f.SetPart(Store, PartStart, PartLength, 1, -1)
                Return f
            End Get
        End Property
    End Class

End Namespace

' The task-pane and ribbon enums of Office core that the VSTO stand-in uses.
Namespace Microsoft.Office.Core

    Public Enum MsoCTPDockPosition
        msoCTPDockPositionLeft = 0
        msoCTPDockPositionRight = 2
    End Enum

    Public Enum RibbonControlSize
        RibbonControlSizeLarge = 1
    End Enum

End Namespace
