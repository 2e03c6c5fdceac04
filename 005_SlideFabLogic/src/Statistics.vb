' Tracks a nested automation run (variants, presentations, slides, loops and shapes) as a tree of
' StatItem objects, and exposes counts, elapsed times and loop images as shared properties for the
' UI to bind to. Start resets everything and pushes a root item. Add opens a child under whatever
' item is on top of a stack, the Current* methods annotate that top item, and CurrentStop pops it
' and stops its clock; the run is marked Completed once the root is popped. Every item is also
' appended to a flat list in creation order, and the read-only properties filter that list again
' each time they are read. After each change StaticPropertyChanged is raised for the names
' affected at that level, and the image collections are changed only through UIDispatcher.
#Region "Imports"

Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports GarveVio

#End Region ' Imports

''' <summary>
''' All state is Shared, so the process holds a single run at a time. Bindings listen to the shared
''' StaticPropertyChanged event rather than to notifications from an instance.
''' </summary>
Public Class Statistics
    Implements INotifyPropertyChanged

#Region "Declarations"
    ''' <summary>
    ''' Root of the tree. Start replaces it with a named Automation-level item, and its stopwatch
    ''' supplies the overall ElapsedMilliseconds and the denominator of CalculationShare.
    ''' </summary>
    Private Shared _root As New StatItem(Nothing)
    ''' <summary>
    ''' Path from the root down to the item that is currently open. Add pushes and CurrentStop pops,
    ''' and every Current* method works on Peek, so the stack must not be empty when they run. Peek
    ''' and Pop throw InvalidOperationException on an empty stack.
    ''' </summary>
    Private Shared _stack As New Stack(Of StatItem)
    ''' <summary>
    ''' Every item added since the last Clear, in creation order, and nothing is ever removed.
    ''' Queries that take the Last match, such as LoopsForCurrentSlide, therefore pick the most
    ''' recently created item of that kind.
    ''' </summary>
    Private Shared _list As New List(Of StatItem)

    ''' <summary>
    ''' Set when CurrentStop pops the final item off the stack, and reset by Clear.
    ''' </summary>
    Private Shared _Completed As Boolean

    ''' <summary>
    ''' Targets assigned by the caller, used only to compute the Remaining* properties. Each setter
    ''' zeroes the next inner target.
    ''' </summary>
    Private Shared _TargettedNumVariants As Integer
    Private Shared _TargettedNumSlides As Integer
    Private Shared _TargettedNumLoops As Integer
    Private Shared _TargettedNumShapesInScope As Integer

    ''' <summary>
    ''' Images holds every loop image added during the run, oldest first. ImagesExceptLast holds the
    ''' same images minus the newest one. Both are modified only on the UI dispatcher thread.
    ''' </summary>
    Private Shared _Images As ObjectModel.ObservableCollection(Of Image)
    Private Shared _ImagesExceptLast As ObjectModel.ObservableCollection(Of Image)

    ' Concurrent access from the backend task and the UI thread during loop
    Private Shared _NumShapesInScopeIncluded As Integer = ShapesInScopeIncluded.Count
    ' Concurrent access from the backend task and the UI thread during loop
    Private Shared _NumShapesInScopeIncludedOK As Integer = ShapesInScopeIncludedOK.Count

#End Region ' Declarations

#Region "Constructors"
    ''' <summary>
    ''' Instances carry no data of their own; everything lives in shared members.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Runs once, before the type is first used. The shared field initialisers above run first, so
    ''' _list already exists and the two cached shape counts start at 0. Besides attaching a no-op
    ''' handler, it creates the two image collections, which later code only clears or adds to.
    ''' </summary>
    Shared Sub New()
        AddHandler StaticPropertyChanged,
            Sub()
            End Sub

        Images = New ObjectModel.ObservableCollection(Of Image)
        ImagesExceptLast = New ObjectModel.ObservableCollection(Of Image)
    End Sub
#End Region ' Constructors

#Region "Methods not dependent on the current state"

    ''' <summary>
    ''' Resets the run. Images are released first because ReleaseImages walks the loops in the
    ''' current _list, and that list is replaced a few lines below. UIDispatcher, ImageEmptyWidth,
    ''' ImageEmptyHeight and RunningInLiteMode keep their values.
    ''' </summary>
    Public Shared Sub Clear()

        ' PowerPoint can crash if open Office files are deleted, the Embedded object in PowerPoint being updated is an Open Office file
        ' We want to release images explicitly, also to reduce chack the GarbageCollector
        ReleaseImages()

        ' Fresh unnamed root whose stopwatch starts immediately. The stack stays empty, so Add and
        ' the Current* methods cannot be used until Start pushes a root.
        _root = New StatItem(Nothing)
        _stack = New Stack(Of StatItem)
        _list = New List(Of StatItem)

        Completed = False

        ' The setter cascades, so this single assignment also zeroes the slide, loop and shape
        ' targets.
        TargettedNumVariants = 0

        ActualOutputPresentationPath = Nothing
        ActualOutputPresentationOnlyTemp = False

        ' Raises change events for every level so bound views drop the previous run's figures.
        ' Slide, Presentation and Automation have no case of their own here, so for them only
        ' ElapsedMilliseconds and CalculationShare are raised.
        NotifyStaticPropertyChangedElapsedMilliseconds(StatItemLevel.Automation)
        NotifyStaticPropertyChangedElapsedMilliseconds(StatItemLevel.Variant)
        NotifyStaticPropertyChangedElapsedMilliseconds(StatItemLevel.Presentation)
        NotifyStaticPropertyChangedElapsedMilliseconds(StatItemLevel.Slide)
        NotifyStaticPropertyChangedElapsedMilliseconds(StatItemLevel.Loop)
        NotifyStaticPropertyChangedElapsedMilliseconds(StatItemLevel.Shape)

        NotifyStaticPropertyChangedNum(StatItemLevel.Shape)
        NotifyStaticPropertyChangedNum(StatItemLevel.Loop)
        NotifyStaticPropertyChangedNum(StatItemLevel.Slide)
        NotifyStaticPropertyChangedNum(StatItemLevel.Presentation)
        NotifyStaticPropertyChangedNum(StatItemLevel.Variant)
        NotifyStaticPropertyChangedNum(StatItemLevel.Automation)

        ' With _list now empty, the Image property falls back to the blank placeholder.
        NotifyStaticPropertyChanged("Image")
        NotifyStaticPropertyChanged("Images")
        NotifyStaticPropertyChanged("ImagesExceptLast")

    End Sub

    ''' <summary>
    ''' Drops image references held by loop items and by both observable collections, then forces a
    ''' full garbage collection. It waits for pending finalizers before returning, so the calling
    ''' thread can pause here.
    ''' </summary>
    Public Shared Sub ReleaseImages()
        For Each sil In Loops
            ' PowerPoint can crash if open Office files are deleted, the Embedded object in PowerPoint being updated is an Open Office file
            With sil
                ' Each loop image is passed to MarshalHelper.Release before the reference is
                ' cleared. Loops is rebuilt from _list, so only items of the current run are
                ' visited.
                MarshalHelper.Release(.Image)
                .Image = Nothing
            End With ' sil
        Next ' sil
        ' Without a dispatcher the two collections keep their contents. Invoke is synchronous, so
        ' both collections are empty when it returns.
        If Not IsNothing(UIDispatcher) Then
            ' Invoke(Delegate, Object()) is the overload Mono's WindowsBase has as well.
            UIDispatcher.Invoke(New Action(
                Sub()
                    If Not IsNothing(Images) Then Images.Clear()
                    If Not IsNothing(ImagesExceptLast) Then ImagesExceptLast.Clear()
                End Sub), New Object() {})
        End If

        ' Collect followed by WaitForPendingFinalizers means finalizers of the released images
        ' have run before the caller continues, for example before Clear builds the new tree.
        Call GC.Collect()
        Call GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Raises the shared event with Nothing as sender. Its name and signature follow the pattern
    ''' WPF uses to notify bindings on static properties. Most callers pass string literals, which
    ''' must match the property identifiers exactly for a binding to refresh.
    ''' </summary>
    Protected Shared Sub NotifyStaticPropertyChanged(propertyName As String)
        RaiseEvent StaticPropertyChanged(Nothing, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Raises the count-related property names for one level, always preceded by
    ''' ElapsedMilliseconds and CalculationShare. Presentation and Automation have no case, so for
    ''' them only that leading pair is raised.
    ''' </summary>
    Private Shared Sub NotifyStaticPropertyChangedNum(l As StatItemLevel)
        NotifyStaticPropertyChangedElapsedMillisecondsAlways()

        Select Case l
            Case StatItemLevel.Variant
                NotifyStaticPropertyChanged("NumVariants")
                NotifyStaticPropertyChanged("NumVariantsIncluded")
                NotifyStaticPropertyChanged("NumVariantsIncluded")
                NotifyStaticPropertyChanged("RemainingNumVariants")

            Case StatItemLevel.Slide
                NotifyStaticPropertyChanged("NumSlides")
                NotifyStaticPropertyChanged("NumSlidesForCurrentVariant")
                NotifyStaticPropertyChanged("RemainingNumSlidesForCurrentVariant")

            Case StatItemLevel.Loop
                NotifyStaticPropertyChanged("NumLoops")
                NotifyStaticPropertyChanged("NumLoopsIncluded")
                NotifyStaticPropertyChanged("NumLoopsForCurrentSlide")
                NotifyStaticPropertyChanged("RemainingNumLoopsForCurrentSlide")

            Case StatItemLevel.Shape
                ' The cached included counts are recomputed here, before the names are raised,
                ' because NumShapesInScopeIncluded and NumShapesInScopeIncludedOK return these
                ' fields instead of filtering _list. For example, marking a second shape in scope
                ' and included moves the cached value from 1 to 2 only once this case runs; until
                ' then readers see the old number.
                _NumShapesInScopeIncluded = ShapesInScopeIncluded.Count
                _NumShapesInScopeIncludedOK = ShapesInScopeIncludedOK.Count
                NotifyStaticPropertyChanged("NumShapesInScope")

                NotifyStaticPropertyChanged("NumShapesInScopeForCurrentLoop")
                NotifyStaticPropertyChanged("RemainingNumShapesInScopeForCurrentLoop")

                NotifyStaticPropertyChanged("NumShapesInScopeChart")
                NotifyStaticPropertyChanged("NumShapesInScopeFilename")
                NotifyStaticPropertyChanged("NumShapesInScopePicture")
                NotifyStaticPropertyChanged("NumShapesInScopeShape")
                NotifyStaticPropertyChanged("NumShapesInScopeTable")
                NotifyStaticPropertyChanged("NumShapesInScopeText")
                NotifyStaticPropertyChanged("NumShapesInScopeThinkcell")

                NotifyStaticPropertyChanged("NumShapesInScopeIncluded")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedChart")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedFilename")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedPicture")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedShape")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedTable")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedText")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedThinkcell")

                NotifyStaticPropertyChanged("NumShapesInScopeIncludedOK")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedOKChart")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedOKFilename")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedOKPicture")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedOKShape")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedOKTable")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedOKText")
                NotifyStaticPropertyChanged("NumShapesInScopeIncludedOKThinkcell")
        End Select
    End Sub

    ''' <summary>
    ''' Raises the timing names for one level. Slide, Presentation and Automation have no case, so
    ''' for them only the pair from NotifyStaticPropertyChangedElapsedMillisecondsAlways is raised.
    ''' </summary>
    Private Shared Sub NotifyStaticPropertyChangedElapsedMilliseconds(l As StatItemLevel)
        NotifyStaticPropertyChangedElapsedMillisecondsAlways()

        Select Case l
            Case StatItemLevel.Variant
                NotifyStaticPropertyChanged("ElapsedMillisecondsCalculationVariants")
                NotifyStaticPropertyChanged("ElapsedMillisecondsCalculationVariantsIncluded")
                NotifyStaticPropertyChanged("ElapsedMillisecondsVariants")
                NotifyStaticPropertyChanged("ElapsedMillisecondsVariantsIncluded")

            Case StatItemLevel.Loop
                NotifyStaticPropertyChanged("ElapsedMillisecondsCalculationLoops")
                NotifyStaticPropertyChanged("ElapsedMillisecondsCalculationLoopsIncluded")
                NotifyStaticPropertyChanged("ElapsedMillisecondsLoops")
                NotifyStaticPropertyChanged("ElapsedMillisecondsLoopsIncluded")

            Case StatItemLevel.Shape
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeChart")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeFilename")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopePicture")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeShape")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeTable")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeText")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeThinkcell")

                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedChart")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedFilename")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedPicture")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedShape")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedTable")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedText")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedThinkcell")

                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedOKChart")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedOKFilename")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedOKPicture")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedOKShape")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedOKTable")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedOKText")
                NotifyStaticPropertyChanged("ElapsedMillisecondsInScopeIncludedOKThinkcell")
        End Select
    End Sub
    ''' <summary>
    ''' Both values are derived from running stopwatches, so they keep changing while no item
    ''' changes. Callers can raise this pair at any moment to refresh them.
    ''' </summary>
    Public Shared Sub NotifyStaticPropertyChangedElapsedMillisecondsAlways()
        NotifyStaticPropertyChanged("ElapsedMilliseconds")
        NotifyStaticPropertyChanged("CalculationShare")
    End Sub
#End Region ' Methods not dependent on the current state

#Region "Methods adding / removing statistical items"
    ''' <summary>
    ''' Opens a new item named n under the item currently on top of the stack. Example: stack
    ''' Automation, Variant, Presentation, Slide, Loop. Add(x, Shape) finds Loop (4) below Shape
    ''' (5), pops nothing, and pushes a shape at level 5 under the loop. A following Add(y, Shape)
    ''' pops x and attaches y to the same loop.
    ''' </summary>
    Public Shared Sub Add(n As String, l As StatItemLevel)
        ' At most one item is popped. A deeper open item must therefore be closed with CurrentStop
        ' before a sibling at a shallower level is added, or the new item ends up under the wrong
        ' parent.
        If _stack.Peek.Level >= l Then _stack.Pop()

        Dim si As StatItem
        ' Shape, Loop and Variant get subclasses carrying Included, scope, image or calculation
        ' timing. Other levels get a plain StatItem. Level is always taken as the parent's Level +
        ' 1, not from l.
        Select Case l
            Case StatItemLevel.Shape
                si = New StatItemShape(n, _stack.Peek)
            Case StatItemLevel.Loop
                si = New StatItemLoop(n, _stack.Peek)
            Case StatItemLevel.Variant
                si = New StatItemVariant(n, _stack.Peek)
            Case Else
                si = New StatItem(n, _stack.Peek)
        End Select

        ' Pushing makes the new item the target of the Current* calls that follow. Appending to
        ' _list lets every count see it.
        _stack.Push(si)
        _list.Add(si)

        ' Notifies level l and every deeper level, since a new parent empties the "current" child
        ' lists. Example: adding a Slide (3) refreshes Slide, Loop and Shape, which are 3, 4 and
        ' 5.
        For ll = l To StatItemLevel.Shape
            NotifyStaticPropertyChangedNum(ll)
        Next ll
    End Sub

    ''' <summary>
    ''' Clear runs first, so a new run discards the previous tree, images and targets. The named
    ''' root goes on both the stack and the list, and its stopwatch, started in the constructor,
    ''' measures the whole run.
    ''' </summary>
    Public Shared Sub Start(n As String)
        Clear()
        _root = New StatItem(n)
        _stack.Push(_root)
        _list.Add(_root)
    End Sub

    ''' <summary>
    ''' Records the outcome on the open item. StopClock keeps any non-zero Result, so a result
    ''' reported here is kept over the one passed later to CurrentStop.
    ''' </summary>
    Public Shared Sub CurrentReportResult(r As LoggingEventType, c As String)
        With _stack.Peek
            .Result = r
            .Comment = c
            NotifyStaticPropertyChangedNum(.Level)
        End With ' _stack.Peek
    End Sub

    ''' <summary>
    ''' Only Shape, Loop and Variant items implement IStatItemIncluded. For a slide or presentation
    ''' this changes nothing but still raises notifications. An excluded item drops out of every
    ''' *Included list and count.
    ''' </summary>
    Public Shared Sub CurrentMarkExcluded()
        Dim si = _stack.Peek
        If TypeOf (si) Is IStatItemIncluded Then CType(si, IStatItemIncluded).Included = False
        NotifyStaticPropertyChangedNum(si.Level)
    End Sub

    ''' <summary>
    ''' InScope starts False, so a shape appears in the ShapesInScope* figures only if this is
    ''' called while that shape is on top of the stack.
    ''' </summary>
    Public Shared Sub CurrentMarkInScope()
        Dim si = _stack.Peek
        If TypeOf (si) Is StatItemShape Then CType(si, StatItemShape).InScope = True
        NotifyStaticPropertyChangedNum(si.Level)
    End Sub

    ''' <summary>
    ''' The export mode decides which per-mode group (Chart, Text, Table and so on) an in-scope
    ''' shape is counted in. Other item types ignore it.
    ''' </summary>
    Public Shared Sub CurrentSetExportMode(em As SM_Shape.SM_ExportMode)
        Dim si = _stack.Peek
        If TypeOf (si) Is StatItemShape Then CType(si, StatItemShape).ExportMode = em
        NotifyStaticPropertyChangedNum(si.Level)
    End Sub

    ''' <summary>
    ''' Records a rendered image for the open loop and appends it to the bound collections. Nothing
    ''' happens when the image is Nothing or no dispatcher has been set.
    ''' </summary>
    Friend Shared Sub CurrentAddImage(image As Image)
        If IsNothing(image) Then Exit Sub
        If IsNothing(UIDispatcher) Then Exit Sub

        Dim si = _stack.Peek
        ' Only a loop item keeps the image, and that is what Image and ReleaseImages read later.
        ' The collections receive it whatever the type of the open item.
        If TypeOf (si) Is StatItemLoop Then CType(si, StatItemLoop).Image = image

        ' Any exception raised while dispatching is caught and discarded, so the run continues and
        ' the loop item still keeps the image from the line above.
        Try
            ' Moves the previous newest image into ImagesExceptLast before adding the new one.
            ' Example: Images A,B and ImagesExceptLast A; adding C gives ImagesExceptLast A,B and
            ' Images A,B,C.
            If Images.Count > 0 Then
                UIDispatcher.Invoke(New Action(
                    Sub()
                        ImagesExceptLast.Add(Images.Last)
                    End Sub), New Object() {})
            End If

            UIDispatcher.Invoke(New Action(Sub() Images.Add(image)), New Object() {})
            NotifyStaticPropertyChanged("Image")
            NotifyStaticPropertyChanged("Images")
            NotifyStaticPropertyChanged("ImagesExceptLast")

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Only Loop and Variant items implement IStatItemCalculatingTime. Their calculation stopwatch
    ''' accumulates over repeated start/stop pairs: two calculations of 120 ms and 80 ms add up to
    ''' 200 ms.
    ''' </summary>
    Public Shared Sub CurrentCalculationStart()
        Dim si = _stack.Peek
        If TypeOf (si) Is IStatItemCalculatingTime Then CType(si, IStatItemCalculatingTime).CalculationStart()
        NotifyStaticPropertyChangedElapsedMilliseconds(si.Level)
    End Sub

    ''' <summary>
    ''' Must be paired with CurrentCalculationStart on the same open item. If another item was
    ''' pushed in between, the stop reaches that item instead.
    ''' </summary>
    Public Shared Sub CurrentCalculationStop()
        Dim si = _stack.Peek
        If TypeOf (si) Is IStatItemCalculatingTime Then CType(si, IStatItemCalculatingTime).CalculationStop()
        NotifyStaticPropertyChangedElapsedMilliseconds(si.Level)
    End Sub

    ''' <summary>
    ''' Pops and stops the open item; r becomes its Result only if no non-zero result was reported
    ''' earlier. Once the root is popped the stack is empty: Completed is set and every count is
    ''' raised again. From then on Image returns the blank placeholder, while Images keeps
    ''' everything collected. A further call throws because Pop needs a non-empty stack.
    ''' </summary>
    Public Shared Sub CurrentStop(r As LoggingEventType)
        Dim si = _stack.Pop
        si.StopClock(r)

        NotifyStaticPropertyChangedElapsedMilliseconds(si.Level)

        If _stack.Count = 0 Then
            Completed = True

            NotifyStaticPropertyChangedNum(StatItemLevel.Shape)
            NotifyStaticPropertyChangedNum(StatItemLevel.Loop)
            NotifyStaticPropertyChangedNum(StatItemLevel.Slide)
            NotifyStaticPropertyChangedNum(StatItemLevel.Presentation)
            NotifyStaticPropertyChangedNum(StatItemLevel.Variant)
            NotifyStaticPropertyChangedNum(StatItemLevel.Automation)
            NotifyStaticPropertyChanged("Image")
            NotifyStaticPropertyChanged("Images")
            NotifyStaticPropertyChanged("ImagesExceptLast")

        End If
    End Sub
#End Region ' Methods adding / removing statistical items

#Region "Methods not adding / removing statistical items"

    ''' <summary>
    ''' Only stored and announced here, and Clear leaves it unchanged. NameOf yields the plain
    ''' property name that bindings expect.
    ''' </summary>
    Public Shared Property RunningInLiteMode As Boolean
        Get
            Return _RunningInLiteMode
        End Get
        Set
            _RunningInLiteMode = Value
            NotifyStaticPropertyChanged(NameOf(Statistics.RunningInLiteMode))
        End Set
    End Property

    ''' <summary>
    ''' Set to Nothing by Clear; changes raise a notification under the property's own name.
    ''' </summary>
    Public Shared Property ActualOutputPresentationPath As String
        Get
            Return _ActualOutputPresentationPath
        End Get
        Set
            _ActualOutputPresentationPath = Value
            NotifyStaticPropertyChanged(NameOf(Statistics.ActualOutputPresentationPath))
        End Set
    End Property

    ''' <summary>
    ''' Reset to False by Clear; stored and announced like the path above.
    ''' </summary>
    Public Shared Property ActualOutputPresentationOnlyTemp As Boolean
        Get
            Return _ActualOutputPresentationOnlyTemp
        End Get
        Set
            _ActualOutputPresentationOnlyTemp = Value
            NotifyStaticPropertyChanged(NameOf(Statistics.ActualOutputPresentationOnlyTemp))
        End Set
    End Property

    ''' <summary>
    ''' Read by NumShapesInScopeForCurrentLoop, which reports at least 1 once the run has completed.
    ''' </summary>
    Public Shared Property Completed As Boolean
        Get
            Return _Completed
        End Get
        Set(value As Boolean)
            _Completed = value
            NotifyStaticPropertyChanged("Completed")
        End Set
    End Property

    ''' <summary>
    ''' Setting this zeroes TargettedNumSlides, which zeroes TargettedNumLoops, which zeroes
    ''' TargettedNumShapesInScope. Targets must therefore be assigned outermost first: variants 4
    ''' and then slides 10 keeps both, but setting slides first would leave them at 0.
    ''' </summary>
    Public Shared Property TargettedNumVariants As Integer
        Get
            Return _TargettedNumVariants
        End Get
        Set(value As Integer)
            _TargettedNumVariants = value
            TargettedNumSlides = 0
            NotifyStaticPropertyChanged("TargettedNumVariants")
            NotifyStaticPropertyChanged("RemainingNumVariants")
            NotifyStaticPropertyChanged("RemainingNumSlidesForCurrentVariant")
        End Set
    End Property

    ''' <summary>
    ''' Resets the loop target (and through it the shape target), so assign it before the loop and
    ''' shape targets of the same slide.
    ''' </summary>
    Public Shared Property TargettedNumSlides As Integer
        Get
            Return _TargettedNumSlides
        End Get
        Set(value As Integer)
            _TargettedNumSlides = value
            TargettedNumLoops = 0
            NotifyStaticPropertyChanged("TargettedNumSlides")
            NotifyStaticPropertyChanged("RemainingNumSlidesForCurrentVariant")
        End Set
    End Property

    ''' <summary>
    ''' Also raises CurrentSlideHasLoops, which is computed from this target.
    ''' </summary>
    Public Shared Property TargettedNumLoops As Integer
        Get
            Return _TargettedNumLoops
        End Get
        Set(value As Integer)
            _TargettedNumLoops = value
            TargettedNumShapesInScope = 0
            NotifyStaticPropertyChanged("TargettedNumLoops")
            NotifyStaticPropertyChanged("CurrentSlideHasLoops")
            NotifyStaticPropertyChanged("RemainingNumLoopsForCurrentSlide")
        End Set
    End Property

    ''' <summary>
    ''' Innermost target; changing it resets nothing else.
    ''' </summary>
    Public Shared Property TargettedNumShapesInScope As Integer
        Get
            Return _TargettedNumShapesInScope
        End Get
        Set(value As Integer)
            _TargettedNumShapesInScope = value
            NotifyStaticPropertyChanged("TargettedNumShapesInScope")
            NotifyStaticPropertyChanged("RemainingNumShapesInScopeForCurrentLoop")
        End Set
    End Property

    ''' <summary>
    ''' Returns the image of the most recently created loop that has one, searching the whole run
    ''' rather than only the current slide. It needs both a non-empty list and a non-empty stack.
    ''' </summary>
    Public Shared ReadOnly Property Image As Drawing.Image
        Get
            If Not IsNothing(_list) AndAlso _list.Count > 0 AndAlso Not IsNothing(_stack) AndAlso _stack.Count > 0 Then
                Dim xls = _list.FindAll(Function(si As StatItem) TypeOf (si) Is StatItemLoop AndAlso Not IsNothing(CType(si, StatItemLoop).Image)).Cast(Of StatItemLoop).ToList
                If xls.Count > 0 Then Return xls.Last.Image
            End If

            ' Blank white placeholder sized by ImageEmptyWidth and ImageEmptyHeight. CInt rounds
            ' to the nearest integer (ties to even), so 100.6 becomes 101. Both sizes default to 0
            ' until the host sets them.
            Return ImageFunctionality.GetEmptyImage(CInt(ImageEmptyWidth), CInt(ImageEmptyHeight), System.Windows.Media.Colors.White)
        End Get
    End Property

#Region "Images by StatItemLoop"

    ''' <summary>
    ''' The setter raises no notification. The shared constructor creates both collections, and
    ''' later code only clears them or adds to them.
    ''' </summary>
    Public Shared Property Images As ObjectModel.ObservableCollection(Of Image)
        Get
            Return _Images
        End Get
        Set
            _Images = Value
        End Set
    End Property

    Public Shared Property ImagesExceptLast As ObjectModel.ObservableCollection(Of Image)
        Get
            Return _ImagesExceptLast
        End Get
        Set
            _ImagesExceptLast = Value
        End Set
    End Property
#End Region ' Images by StatItemLoop

#Region "Variants"
    ''' <summary>
    ''' Time since the root was created. Between Clear and Start this is the unnamed root made by
    ''' Clear, whose clock is already running.
    ''' </summary>
    Public Shared ReadOnly Property ElapsedMilliseconds As Long
        Get
            Return _root.ElapsedMilliseconds
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt from _list on every read, so NumVariants and each sum below scan the whole run
    ''' again. The cost grows with the number of items.
    ''' </summary>
    Public Shared ReadOnly Property Variants As List(Of StatItem)
        Get
            Return _list.FindAll(Function(si As StatItem) TypeOf (si) Is StatItemVariant)
        End Get
    End Property

    Public Shared ReadOnly Property VariantsIncluded As List(Of StatItem)
        Get
            ' Included defaults to True, so a variant is counted here unless CurrentMarkExcluded
            ' was called while it was open.
            Return _list.FindAll(Function(si As StatItem) TypeOf (si) Is StatItemVariant AndAlso CType(si, StatItemVariant).Included)
        End Get
    End Property

    Public Shared ReadOnly Property NumVariants As Integer
        Get
            Return Variants.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumVariantsIncluded As Integer
        Get
            Return VariantsIncluded.Count
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsVariants As Long
        Get
            ' Sum of full variant durations, including the time of any variant still running. An
            ' empty list sums to 0.
            Return Variants.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsVariantsIncluded As Long
        Get
            Return VariantsIncluded.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    ''' <summary>
    ''' Only the portions timed between CurrentCalculationStart and CurrentCalculationStop on
    ''' variant items.
    ''' </summary>
    Public Shared ReadOnly Property ElapsedMillisecondsCalculationVariants As Long
        Get
            Return Variants.Select(Function(si) CType(si, StatItemVariant).ElapsedMillisecondsCalculation).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsCalculationVariantsIncluded As Long
        Get
            Return VariantsIncluded.Select(Function(si) CType(si, StatItemVariant).ElapsedMillisecondsCalculation).Sum
        End Get
    End Property

    ''' <summary>
    ''' Slides are plain StatItem objects, so they are matched by Level rather than by type.
    ''' </summary>
    Public Shared ReadOnly Property Slides As List(Of StatItem)
        Get
            Return _list.FindAll(Function(si As StatItem) si.Level = StatItemLevel.Slide).ToList
        End Get
    End Property

#Region "Slides - Current Variant"
    ''' <summary>
    ''' Takes the newest variant, then its first child (the presentation level, given how Add nests
    ''' items), and returns that child's children. Slides under a second presentation of the same
    ''' variant are not included. Without a variant or children, the result is an empty list.
    ''' </summary>
    Public Shared ReadOnly Property SlidesForCurrentVariant As List(Of StatItem)
        Get
            If Not IsNothing(_list) AndAlso _list.Count > 0 Then
                Dim xmss = _list.FindAll(Function(si As StatItem) si.Level = StatItemLevel.Variant).ToList
                If xmss.Count > 0 Then
                    Dim children = xmss.Last.Children
                    If Not IsNothing(children) AndAlso children.Count > 0 Then Return children.First.Children
                End If
            End If

            Return New List(Of StatItem)
        End Get
    End Property

    ''' <summary>
    ''' Children of the newest slide created in the run, which is the slide still being processed or
    ''' the last one finished.
    ''' </summary>
    Public Shared ReadOnly Property LoopsForCurrentSlide As List(Of StatItem)
        Get
            If Not IsNothing(_list) AndAlso _list.Count > 0 Then
                Dim xmss = _list.FindAll(Function(si As StatItem) si.Level = StatItemLevel.Slide).ToList
                If xmss.Count > 0 Then Return xmss.Last.Children
            End If

            Return New List(Of StatItem)
        End Get
    End Property

    ''' <summary>
    ''' All children of the newest loop, whether or not they were marked in scope. This differs from
    ''' the ShapesInScope* figures, which require InScope.
    ''' </summary>
    Public Shared ReadOnly Property ShapesInScopeForCurrentLoop As List(Of StatItem)
        Get
            If Not IsNothing(_list) AndAlso _list.Count > 0 Then
                Dim xmss = _list.FindAll(Function(si As StatItem) si.Level = StatItemLevel.Loop).ToList
                If xmss.Count > 0 Then Return xmss.Last.Children
            End If

            Return New List(Of StatItem)
        End Get
    End Property

#End Region ' Slides - Current Variant

    Public Shared ReadOnly Property NumSlides As Integer
        Get
            Return Slides.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumSlidesForCurrentVariant As Integer
        Get
            Return SlidesForCurrentVariant.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumLoopsForCurrentSlide As Integer
        Get
            Return LoopsForCurrentSlide.Count
        End Get
    End Property

    ''' <summary>
    ''' After completion the count is at least 1, even for a loop without shapes. With a target of 3
    ''' and no children, RemainingNumShapesInScopeForCurrentLoop then reports 2 instead of 3.
    ''' </summary>
    Public Shared ReadOnly Property NumShapesInScopeForCurrentLoop As Integer
        Get
            Return If(Completed, Math.Max(1, ShapesInScopeForCurrentLoop.Count), ShapesInScopeForCurrentLoop.Count)
        End Get
    End Property

#Region "Loops"
    ''' <summary>
    ''' Filtered by type and cast, so each element exposes Image, Included and
    ''' ElapsedMillisecondsCalculation.
    ''' </summary>
    Public Shared ReadOnly Property Loops As List(Of StatItemLoop)
        Get
            Return _list.FindAll(Function(si As StatItem) TypeOf (si) Is StatItemLoop).Cast(Of StatItemLoop).ToList
        End Get
    End Property

    ''' <summary>
    ''' Loops not marked excluded. Included starts True on every loop.
    ''' </summary>
    Public Shared ReadOnly Property LoopsIncluded As List(Of StatItemLoop)
        Get
            Return _list.FindAll(Function(si As StatItem) TypeOf (si) Is StatItemLoop).Cast(Of StatItemLoop).Where(Function(si As StatItemLoop) si.Included).ToList
        End Get
    End Property

    Public Shared ReadOnly Property NumLoops As Integer
        Get
            Return Loops.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumLoopsIncluded As Integer
        Get
            Return LoopsIncluded.Count
        End Get
    End Property

    ''' <summary>
    ''' Whole loop durations, including the clock of any loop still open.
    ''' </summary>
    Public Shared ReadOnly Property ElapsedMillisecondsLoops As Long
        Get
            Return Loops.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsLoopsIncluded As Long
        Get
            Return LoopsIncluded.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    ''' <summary>
    ''' Calculation time only, summed over all loops. Together with the variant total it forms the
    ''' numerator of CalculationShare.
    ''' </summary>
    Public Shared ReadOnly Property ElapsedMillisecondsCalculationLoops As Long
        Get
            Return Loops.Select(Function(si) CType(si, StatItemLoop).ElapsedMillisecondsCalculation).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsCalculationLoopsIncluded As Long
        Get
            Return LoopsIncluded.Select(Function(si) CType(si, StatItemLoop).ElapsedMillisecondsCalculation).Sum
        End Get
    End Property

#End Region ' Loops

#Region "Shapes in Scope"
    ''' <summary>
    ''' Shape items that were marked in scope, whatever their inclusion or result. Every per-mode
    ''' group below starts from this list.
    ''' </summary>
    Public Shared ReadOnly Property ShapesInScope As List(Of StatItemShape)
        Get
            Return _list.FindAll(Function(si As StatItem) TypeOf (si) Is StatItemShape).Cast(Of StatItemShape).Where(Function(si As StatItemShape) si.InScope).ToList
        End Get
    End Property

    ''' <summary>
    ''' Adds the Included condition. The count of this list is cached in _NumShapesInScopeIncluded.
    ''' </summary>
    Public Shared ReadOnly Property ShapesInScopeIncluded As List(Of StatItemShape)
        Get
            Return _list.FindAll(Function(si As StatItem) TypeOf (si) Is StatItemShape).Cast(Of StatItemShape).Where(Function(si As StatItemShape) si.InScope AndAlso si.Included).ToList
        End Get
    End Property

    ''' <summary>
    ''' Additionally requires Result to equal OK, as set through CurrentReportResult or CurrentStop.
    ''' </summary>
    Public Shared ReadOnly Property ShapesInScopeIncludedOK As List(Of StatItemShape)
        Get
            Return _list.FindAll(Function(si As StatItem) TypeOf (si) Is StatItemShape).Cast(Of StatItemShape).Where(Function(si As StatItemShape) si.InScope AndAlso si.Included AndAlso si.Result = LoggingEventType.OK).ToList
        End Get
    End Property

    ''' <summary>
    ''' Counted live on every read, unlike the two cached included counts below.
    ''' </summary>
    Public Shared ReadOnly Property NumShapesInScope As Integer
        Get
            Return ShapesInScope.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the value cached at the last Shape-level notification instead of filtering _list. It
    ''' starts at 0 after type initialisation.
    ''' </summary>
    Public Shared ReadOnly Property NumShapesInScopeIncluded As Integer
        Get
            Return _NumShapesInScopeIncluded
        End Get
    End Property

    ''' <summary>
    ''' Cached in the same way as NumShapesInScopeIncluded and refreshed in the same place.
    ''' </summary>
    Public Shared ReadOnly Property NumShapesInScopeIncludedOK As Integer
        Get
            Return _NumShapesInScopeIncludedOK
        End Get
    End Property

    ''' <summary>
    ''' Each export-mode group filters ShapesInScope by one mode and then adds the Included and OK
    ''' conditions. Example: three in-scope chart shapes, one excluded and one not OK, give Chart 3,
    ''' IncludedChart 2 and IncludedOKChart 1.
    ''' </summary>
    Public Shared ReadOnly Property ShapesInScopeChart As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Chart).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedChart As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Chart AndAlso si.Included).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedOKChart As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Chart AndAlso si.Included AndAlso si.Result = LoggingEventType.OK).ToList
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeChart As Integer
        Get
            Return ShapesInScopeChart.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedChart As Integer
        Get
            Return ShapesInScopeIncludedChart.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedOKChart As Integer
        Get
            Return ShapesInScopeIncludedOKChart.Count
        End Get
    End Property

    ''' <summary>
    ''' Sums each shape's whole stopwatch time. A shape still open adds its running time.
    ''' </summary>
    Public Shared ReadOnly Property ElapsedMillisecondsInScopeChart As Long
        Get
            Return ShapesInScopeChart.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedChart As Long
        Get
            Return ShapesInScopeIncludedChart.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedOKChart As Long
        Get
            Return ShapesInScopeIncludedOKChart.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    ''' <summary>
    ''' Text group, following the same three-step filter as the chart group.
    ''' </summary>
    Public Shared ReadOnly Property ShapesInScopeText As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Text).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedText As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Text AndAlso si.Included).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedOKText As List(Of StatItemShape)
        Get
            ' The filter is split over two lines but applies the same three conditions as the
            ' other IncludedOK lists.
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Text AndAlso
                                                                     si.Included AndAlso si.Result = LoggingEventType.OK).ToList
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeText As Integer
        Get
            Return ShapesInScopeText.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedText As Integer
        Get
            Return ShapesInScopeIncludedText.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedOKText As Integer
        Get
            Return ShapesInScopeIncludedOKText.Count
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeText As Long
        Get
            Return ShapesInScopeText.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedText As Long
        Get
            Return ShapesInScopeIncludedText.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedOKText As Long
        Get
            Return ShapesInScopeIncludedOKText.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    ''' <summary>
    ''' Group for shapes whose export mode is Shape; the mode name matches the level name, but only
    ''' ExportMode is tested here.
    ''' </summary>
    Public Shared ReadOnly Property ShapesInScopeShape As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Shape).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedShape As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Shape AndAlso si.Included).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedOKShape As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Shape AndAlso si.Included AndAlso si.Result = LoggingEventType.OK).ToList
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeShape As Integer
        Get
            Return ShapesInScopeShape.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedShape As Integer
        Get
            Return ShapesInScopeIncludedShape.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedOKShape As Integer
        Get
            Return ShapesInScopeIncludedOKShape.Count
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeShape As Long
        Get
            Return ShapesInScopeShape.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedShape As Long
        Get
            Return ShapesInScopeIncludedShape.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedOKShape As Long
        Get
            Return ShapesInScopeIncludedOKShape.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    ''' <summary>
    ''' Table group. The counts and times below feed NotifyStaticPropertyChangedNum and
    ''' NotifyStaticPropertyChangedElapsedMilliseconds under the matching names.
    ''' </summary>
    Public Shared ReadOnly Property ShapesInScopeTable As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Table).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedTable As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Table AndAlso si.Included).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedOKTable As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Table AndAlso si.Included AndAlso si.Result = LoggingEventType.OK).ToList
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeTable As Integer
        Get
            Return ShapesInScopeTable.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedTable As Integer
        Get
            Return ShapesInScopeIncludedTable.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedOKTable As Integer
        Get
            Return ShapesInScopeIncludedOKTable.Count
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeTable As Long
        Get
            Return ShapesInScopeTable.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedTable As Long
        Get
            Return ShapesInScopeIncludedTable.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedOKTable As Long
        Get
            Return ShapesInScopeIncludedOKTable.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    ''' <summary>
    ''' Picture group, same filtering as above.
    ''' </summary>
    Public Shared ReadOnly Property ShapesInScopePicture As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Picture).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedPicture As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Picture AndAlso si.Included).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedOKPicture As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Picture AndAlso si.Included AndAlso si.Result = LoggingEventType.OK).ToList
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopePicture As Integer
        Get
            Return ShapesInScopePicture.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedPicture As Integer
        Get
            Return ShapesInScopeIncludedPicture.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedOKPicture As Integer
        Get
            Return ShapesInScopeIncludedOKPicture.Count
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopePicture As Long
        Get
            Return ShapesInScopePicture.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedPicture As Long
        Get
            Return ShapesInScopeIncludedPicture.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedOKPicture As Long
        Get
            Return ShapesInScopeIncludedOKPicture.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    ''' <summary>
    ''' Filename group, same filtering as above.
    ''' </summary>
    Public Shared ReadOnly Property ShapesInScopeFilename As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Filename).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedFilename As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Filename AndAlso si.Included).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedOKFilename As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.Filename AndAlso si.Included AndAlso si.Result = LoggingEventType.OK).ToList
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeFilename As Integer
        Get
            Return ShapesInScopeFilename.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedFilename As Integer
        Get
            Return ShapesInScopeIncludedFilename.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedOKFilename As Integer
        Get
            Return ShapesInScopeIncludedOKFilename.Count
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeFilename As Long
        Get
            Return ShapesInScopeFilename.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedFilename As Long
        Get
            Return ShapesInScopeIncludedFilename.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedOKFilename As Long
        Get
            Return ShapesInScopeIncludedOKFilename.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    ''' <summary>
    ''' Group for the ThinkCell export mode. Its property names end in Thinkcell, and the
    ''' notification lists use that spelling.
    ''' </summary>
    Public Shared ReadOnly Property ShapesInScopeThinkcell As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.ThinkCell).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedThinkcell As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.ThinkCell AndAlso si.Included).ToList
        End Get
    End Property

    Public Shared ReadOnly Property ShapesInScopeIncludedOKThinkcell As List(Of StatItemShape)
        Get
            Return ShapesInScope.Where(Function(si As StatItemShape) si.ExportMode = SM_Shape.SM_ExportMode.ThinkCell AndAlso si.Included AndAlso si.Result = LoggingEventType.OK).ToList
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeThinkcell As Integer
        Get
            Return ShapesInScopeThinkcell.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedThinkcell As Integer
        Get
            Return ShapesInScopeIncludedThinkcell.Count
        End Get
    End Property

    Public Shared ReadOnly Property NumShapesInScopeIncludedOKThinkcell As Integer
        Get
            Return ShapesInScopeIncludedOKThinkcell.Count
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeThinkcell As Long
        Get
            Return ShapesInScopeThinkcell.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedThinkcell As Long
        Get
            Return ShapesInScopeIncludedThinkcell.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    Public Shared ReadOnly Property ElapsedMillisecondsInScopeIncludedOKThinkcell As Long
        Get
            Return ShapesInScopeIncludedOKThinkcell.Select(Function(si) si.ElapsedMilliseconds).Sum
        End Get
    End Property

    ''' <summary>
    ''' Share of the run spent in loop and variant calculation. Example: root 2000 ms, loop
    ''' calculation 300 ms, variant calculation 500 ms gives 0.4. NaN is returned before any time
    ''' has passed.
    ''' </summary>
    Public Shared ReadOnly Property CalculationShare As Double
        Get
            If ElapsedMilliseconds <= 0 Then
                Return Double.NaN
            Else
                Return (ElapsedMillisecondsCalculationLoops + ElapsedMillisecondsCalculationVariants) / ElapsedMilliseconds
            End If
        End Get
    End Property

    ''' <summary>
    ''' Never negative: a target of 3 with 5 variants created gives 0. A target of 0, as after
    ''' Clear, always gives 0.
    ''' </summary>
    Public Shared ReadOnly Property RemainingNumVariants As Integer
        Get
            Return Math.Max(0, TargettedNumVariants - NumVariants)
        End Get
    End Property

    ''' <summary>
    ''' Counts only the slides of the current variant's first presentation against
    ''' TargettedNumSlides.
    ''' </summary>
    Public Shared ReadOnly Property RemainingNumSlidesForCurrentVariant As Integer
        Get
            Return Math.Max(0, TargettedNumSlides - NumSlidesForCurrentVariant)
        End Get
    End Property

    Public Shared ReadOnly Property RemainingNumLoopsForCurrentSlide As Integer
        Get
            Return Math.Max(0, TargettedNumLoops - NumLoopsForCurrentSlide)
        End Get
    End Property

    ''' <summary>
    ''' Uses the Completed-adjusted count, so after the run ends the result is at most the target
    ''' minus 1.
    ''' </summary>
    Public Shared ReadOnly Property RemainingNumShapesInScopeForCurrentLoop As Integer
        Get
            Return Math.Max(0, TargettedNumShapesInScope - NumShapesInScopeForCurrentLoop)
        End Get
    End Property

    ''' <summary>
    ''' CInt of a Boolean gives -1 for True and 0 for False, so a loop target of 3 yields -1 and a
    ''' target of 1 yields 0.
    ''' </summary>
    Public Shared ReadOnly Property CurrentSlideHasLoops As Integer
        Get
            Return CInt(TargettedNumLoops > 1)
        End Get
    End Property

#End Region ' Shapes in Scope

#End Region ' Variants

#End Region ' Methods not adding / removing statistical items

    ''' <summary>
    ''' One node of the run tree, holding its own stopwatch, result and comment, plus links to its
    ''' parent and children.
    ''' </summary>
    Public Class StatItem

        ''' <summary>
        ''' Root form: Automation level, no parent. The stopwatch starts at construction, so elapsed
        ''' time covers everything from creation to StopClock.
        ''' </summary>
        Public Sub New(n As String)
            Name = n
            Level = StatItemLevel.Automation
            _stopwatch.Start()
        End Sub

        ''' <summary>
        ''' The child's level is one deeper than its parent's, and assigning Parent adds the child
        ''' to the parent's Children. Shape at 5 is the deepest named level.
        ''' </summary>
        Public Sub New(n As String, p As StatItem)
            Name = n
            Parent = p
            Level = CType(p.Level + 1, StatItemLevel)
            _stopwatch.Start()
        End Sub

        Private _Name As String
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set
                _Name = Value
            End Set
        End Property

        Private _parent As StatItem
        ''' <summary>
        ''' Each assignment appends this item to the new parent's Children. The item is not removed
        ''' from a previous parent's list.
        ''' </summary>
        Public Property Parent As StatItem
            Get
                Return _parent
            End Get
            Set(value As StatItem)
                _parent = value
                _parent.AddChild(Me)
            End Set
        End Property

        Private _Level As StatItemLevel
        Public Property Level As StatItemLevel
            Get
                Return _Level
            End Get
            Set
                _Level = Value
            End Set
        End Property

        ''' <summary>
        ''' Created with the item. The public ElapsedMilliseconds keeps growing until StopClock is
        ''' called.
        ''' </summary>
        Private _stopwatch As New Stopwatch
        Public ReadOnly Property ElapsedMilliseconds As Long
            Get
                Return _stopwatch.ElapsedMilliseconds
            End Get
        End Property
        ''' <summary>
        ''' Result is replaced by r only while it still equals Nothing, the enum's zero value. A
        ''' non-zero result reported earlier survives the stop.
        ''' </summary>
        Public Sub StopClock(r As LoggingEventType)
            If Result = Nothing Then Result = r
            _stopwatch.Stop()
        End Sub

        ''' <summary>
        ''' Starts as None. CurrentReportResult or StopClock sets it, and the OK lists compare it
        ''' with LoggingEventType.OK.
        ''' </summary>
        Public Property Result As LoggingEventType = LoggingEventType.None
        Public Property Comment As String

        Private _Children As New List(Of StatItem)
        ''' <summary>
        ''' AddChild writes to the backing field, so after the setter replaces the list, later
        ''' children are added to the new list.
        ''' </summary>
        Public Property Children As List(Of StatItem)
            Get
                Return _Children
            End Get
            Set(value As List(Of StatItem))
                _Children = value
            End Set
        End Property

        Private Sub AddChild(statItem As StatItem)
            _Children.Add(statItem)
        End Sub

    End Class

    ''' <summary>
    ''' Implemented by Shape, Loop and Variant items so CurrentMarkExcluded can clear the flag
    ''' without knowing the concrete type.
    ''' </summary>
    Public Interface IStatItemIncluded
        Property Included As Boolean
    End Interface

    ''' <summary>
    ''' Implemented by Loop and Variant items. CurrentCalculationStart and CurrentCalculationStop
    ''' call it on the open item when it qualifies.
    ''' </summary>
    Public Interface IStatItemCalculatingTime
        Sub CalculationStart()
        Sub CalculationStop()
    End Interface

    ''' <summary>
    ''' Shape-level item with inclusion, scope and export mode. It counts toward the shape
    ''' statistics only once InScope is set.
    ''' </summary>
    Public Class StatItemShape

        Inherits StatItem
        Implements IStatItemIncluded

        ''' <summary>
        ''' Without a parent this creates an Automation-level item. Add always uses the two-argument
        ''' form.
        ''' </summary>
        Public Sub New(n As String)
            MyBase.New(n)
        End Sub

        Public Sub New(n As String, p As StatItem)
            MyBase.New(n, p)
        End Sub

        Public Property Included As Boolean = True Implements IStatItemIncluded.Included
        Public Property InScope As Boolean = False

        Public Property ExportMode As SM_Shape.SM_ExportMode

    End Class

    ''' <summary>
    ''' Loop-level item that can hold a rendered image and keeps a second stopwatch for calculation
    ''' time.
    ''' </summary>
    Public Class StatItemLoop

        Inherits StatItem

        Implements IStatItemIncluded
        Implements IStatItemCalculatingTime

        Public Sub New(n As String)
            MyBase.New(n)
        End Sub

        Public Sub New(n As String, p As StatItem)
            MyBase.New(n, p)
        End Sub

        Public Property Image As Image

        Public Property Included As Boolean = True Implements IStatItemIncluded.Included

        ''' <summary>
        ''' Independent of the item's own stopwatch. It runs only between CalculationStart and
        ''' CalculationStop, adding up over repeated pairs.
        ''' </summary>
        Private _stopwatchCalculation As New Stopwatch
        Public Sub CalculationStart() Implements IStatItemCalculatingTime.CalculationStart
            _stopwatchCalculation.Start()
        End Sub

        Public Sub CalculationStop() Implements IStatItemCalculatingTime.CalculationStop
            _stopwatchCalculation.Stop()
        End Sub

        Public ReadOnly Property ElapsedMillisecondsCalculation As Long
            Get
                Return _stopwatchCalculation.ElapsedMilliseconds
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Variant-level item with inclusion and calculation time; it has no image.
    ''' </summary>
    Public Class StatItemVariant

        Inherits StatItem

        Implements IStatItemIncluded
        Implements IStatItemCalculatingTime

        Public Sub New(n As String)
            MyBase.New(n)
        End Sub

        Public Sub New(n As String, p As StatItem)
            MyBase.New(n, p)
        End Sub

        Public Property Included As Boolean = True Implements IStatItemIncluded.Included

        ''' <summary>
        ''' Separate calculation clock, adding up over repeated start/stop pairs like the loop's.
        ''' </summary>
        Private _stopwatchCalculation As New Stopwatch
        Public Sub CalculationStart() Implements IStatItemCalculatingTime.CalculationStart
            _stopwatchCalculation.Start()
        End Sub

        Public Sub CalculationStop() Implements IStatItemCalculatingTime.CalculationStop
            _stopwatchCalculation.Stop()
        End Sub

        Public ReadOnly Property ElapsedMillisecondsCalculation As Long
            Get
                Return _stopwatchCalculation.ElapsedMilliseconds
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Deeper levels have larger values. Add's comparison with the top of the stack and the
    ''' constructor's parent-plus-one both depend on this order.
    ''' </summary>
    Public Enum StatItemLevel
        Shape = 5
        [Loop] = 4
        Slide = 3
        Presentation = 2
        [Variant] = 1
        Automation = 0
    End Enum

#Region "Promote variables to UI"
    ''' <summary>
    ''' Shared change notification raised by NotifyStaticPropertyChanged with a Nothing sender and
    ''' the affected property name.
    ''' </summary>
    Public Shared Event StaticPropertyChanged As EventHandler(Of PropertyChangedEventArgs)

    ''' <summary>
    ''' Declared to satisfy INotifyPropertyChanged; change notifications in this class go through
    ''' StaticPropertyChanged.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler _
                   Implements INotifyPropertyChanged.PropertyChanged
    Private Shared _UIDispatcher As System.Windows.Threading.Dispatcher
    ''' <summary>
    ''' Dispatcher of the UI thread, set by the host. While it is Nothing, CurrentAddImage ignores
    ''' images and ReleaseImages leaves the collections unchanged.
    ''' </summary>
    Public Shared Property UIDispatcher As System.Windows.Threading.Dispatcher
        Get
            Return _UIDispatcher
        End Get
        Set(value As System.Windows.Threading.Dispatcher)
            _UIDispatcher = value
        End Set
    End Property
    ''' <summary>
    ''' Size of the blank placeholder returned by Image; both default to 0 until assigned.
    ''' </summary>
    Public Shared Property ImageEmptyWidth As Single
    Public Shared Property ImageEmptyHeight As Single
    Private Shared _ActualOutputPresentationOnlyTemp As Boolean
    Private Shared _RunningInLiteMode As Boolean
    Private Shared _ActualOutputPresentationPath As String
#End Region ' Promote variables to UI

End Class ' Statistics
