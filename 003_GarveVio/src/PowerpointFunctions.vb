' Helper routines for automating PowerPoint through COM interop. They cover reading and writing
' PowerPoint options in the current user's registry, working out the installed release, closing
' presentations and clearing slides, and switching add-ins off and back on. They also export a
' slide as an image, find shapes, shrink text to fit a shape, handle shape, slide and presentation
' tags, grow tables and reorder slides by a tag value. The add-in routines work in pairs: a
' Disable call returns a dictionary of what it switched off, and that dictionary goes, with the
' same exclusion list, to the matching Restore call. COM objects fetched inside a routine are
' released with MarshalHelper.Release, but a shape, add-in or slide that is returned is left for
' the caller to release.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports GarveVio.AltaVel

Public Module PowerpointFunctions
    ''' <summary>
    ''' Reads a value from the Powerpoint Options key for the given OfficeVersion segment. A missing
    ''' key returns 0. A missing value makes GetValue return Nothing, and CInt(Nothing) is 0, so the
    ''' caller cannot tell an absent setting from a stored 0.
    ''' </summary>
    Public Function GetPowerpointRegistryOption(ByVal OfficeVersion As String, ByVal name As String) As Integer
        Dim valueholder As Integer
        Dim strRegPath As String = "SOFTWARE\\Microsoft\\Office\\" & OfficeVersion & "\\Powerpoint\\Options"
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(strRegPath)
        If key Is Nothing Then
            Return 0
        Else
            valueholder = CInt(key.GetValue(name))
        End If
        Return valueholder
    End Function

    ''' <summary>
    ''' Builds the same key path as GetPowerpointRegistryOption, so both must get the same
    ''' OfficeVersion segment for the read-back to see the write.
    ''' </summary>
    Public Function SetPowerpointRegistryOption(ByVal OfficeVersion As String, ByVal name As String, ByVal value As Integer) As Integer
        Dim strRegPath As String = "SOFTWARE\\Microsoft\\Office\\" & OfficeVersion & "\\Powerpoint\\Options"
        ' The key is opened for writing. If it does not exist, nothing is written and no error is
        ' raised; a missing value is created. The value now stored is returned (0 without the key).
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(strRegPath, True)
        If key IsNot Nothing Then key.SetValue(name, CInt(value), RegistryValueKind.DWord)
        Return GetPowerpointRegistryOption(OfficeVersion, name)
    End Function

    ''' <summary>
    ''' Takes the text before the first dot of Application.Version as the major number, so "16.0"
    ''' gives 16. A version without a dot, or a Nothing application, gives 0.
    ''' </summary>
    Public Function GetPowerPointVersionMajor(ByRef pptApp As Microsoft.Office.Interop.PowerPoint.Application) As Double
        Dim strLastError As String = ""
        Dim blnDebug As Boolean = False

        If Not IsNothing(pptApp) Then
            If pptApp.Version.Contains(".") Then
                Return CDbl(Split(pptApp.Version, ".")(0))
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Gets the Application from the slide, delegates to the Application overload and releases its
    ''' own Application reference before returning. A Nothing slide gives 0.
    ''' </summary>
    Public Function GetPowerPointVersionMajor(ByRef pptSlide As Microsoft.Office.Interop.PowerPoint.Slide) As Double
        Dim strLastError As String = ""
        Dim blnDebug As Boolean = False

        If Not IsNothing(pptSlide) Then
            Dim pptApp As PowerPoint.Application = pptSlide.Application
            Dim versionMajor As Double = GetPowerPointVersionMajor(pptApp)
            MarshalHelper.Release(pptApp)
            Return versionMajor
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Maps the major version to a release year: 14 gives 2010 and 15 gives 2013, while 16 is
    ''' refined through the registry. Any other major, including the 0 returned for a Nothing
    ''' application, falls through to 0.
    ''' </summary>
    Public Function GetExactPowerPointVersion(ByRef pptApp As PowerPoint.Application) As Integer
        Dim major As Double = GetPowerPointVersionMajor(pptApp)
        If major = 14 Then Return 2010
        If major = 15 Then Return 2013
        ' Major version 16 is shared by 2016 and later releases, which are told apart by the value
        ' names under the licensing key. The first name that matches wins, and 2016 is returned
        ' when none match or the key is missing.
        If major = 16 Then
            ' The full version string, for example "16.0", is the registry segment here, not the
            ' major number.
            Dim strRegPath As String = "SOFTWARE\\Microsoft\\Office\\" & pptApp.Version & "\\Common\\Licensing\\LicensingNext"
            Dim registryKeyList As List(Of String) = If(Registry.CurrentUser.OpenSubKey(strRegPath)?.GetValueNames, New String() {}).ToList
            For Each KeyName In registryKeyList
                If KeyName.Contains("365") Then Return 365
                If KeyName.Contains("2019") Then Return 2019
                ' Picks up a year that no earlier check caught: a name containing "Retail2021"
                ' gives index of "202", the four characters "2021" are numeric and 2021 is
                ' returned. If "202" sits too near the end, or is followed by a non-digit, this
                ' name is skipped and the loop moves on.
                If KeyName.Contains("202") Then
                    Dim yearIndex As Integer = KeyName.IndexOf("202")
                    If yearIndex + 4 <= KeyName.Length Then
                        Dim year As String = KeyName.Substring(yearIndex, 4)
                        If IsNumeric(year) Then Return CInt(year)
                    End If
                End If
            Next
            Return 2016
        End If
        ' Majors 17 and 18 map straight to the values shown, without any registry lookup.
        If major = 17 Then Return 2098
        If major = 18 Then Return 2099
        Return 0
    End Function

    ''' <summary>
    ''' True for 365 or any year of 2019 or later, so 2016 gives False while 2021, 2098 and 2099
    ''' give True.
    ''' </summary>
    Public Function IsAtLeastPowerPoint365or2019(ByRef pptapp As PowerPoint.Application) As Boolean
        Dim version As Integer = GetExactPowerPointVersion(pptapp)
        Return version = 365 Or version >= 2019
    End Function

    ''' <summary>
    ''' Always deletes item 1 because the remaining slides shift down after each delete, so the loop
    ''' ends once Count reaches zero. Each deleted slide's wrapper is released at once.
    ''' </summary>
    Public Sub RemoveAllSlides(ByRef pres As Presentation)
        If Not IsNothing(pres) Then
            Dim slideList As Slides = pres.Slides
            While slideList.Count > 0
                Dim currentSlide As Slide = slideList.Item(1)
                currentSlide.Delete()
                MarshalHelper.Release(currentSlide)
            End While
            MarshalHelper.Release(slideList)
        End If
    End Sub

    ''' <summary>
    ''' Closes the open presentation whose name is given, without a save prompt. The application is
    ''' made visible for the close and its earlier visibility is put back afterwards.
    ''' </summary>
    Public Sub ClosePresentation(ByRef pptApp As PowerPoint.Application, ByVal name As String)
        Dim blnDebug As Boolean = False
        Dim strLastError As String = ""
        Dim pptPresentations As Presentations = pptApp.Presentations
        Dim pptPresentation As Presentation = Nothing
        Dim visibilitysave = pptApp.Visible
        Try
            pptApp.Visible = MsoTriState.msoTrue
            pptPresentation = pptPresentations(name)
            ' Marking the presentation as saved stops PowerPoint from asking about unsaved
            ' changes, so unsaved edits are thrown away on Close.
            pptPresentation.Saved = MsoTriState.msoTrue
            If pptPresentation.Windows.Count > 0 Then pptPresentation.Windows(1).Activate()
            pptPresentation.Close()

        Catch ex As Exception
            ' Any failure, such as no presentation with that name, is swallowed. blnDebug is fixed
            ' at False, so no message box appears and the caller gets no sign of failure.
            If blnDebug Then MsgBox(ex.Message)
        Finally
            MarshalHelper.Release(pptPresentations)
            MarshalHelper.Release(pptPresentation)

            ' This sits in Finally so the visibility is restored even when the lookup or Close
            ' fails.
            pptApp.Visible = visibilitysave
        End Try

    End Sub

    ''' <summary>
    ''' Scans the COM add-ins by index and returns the first whose ProgId equals name. Non-matching
    ''' items are released as they are passed. The match is not released, so the caller owns it.
    ''' Returns Nothing when nothing matches or when a COM or other error is logged as a warning.
    ''' </summary>
    Public Function GetPPTComAddin(ByVal ppt As Microsoft.Office.Interop.PowerPoint.Application, ByVal name As String, ByRef log As HSLogger) As COMAddIn
        Dim addIn As COMAddIn = Nothing

        Try
            Dim addinCollection = ppt.COMAddIns
            If Not IsNothing(addinCollection) Then
                Dim size As Integer = addinCollection.Count()
                Dim i As Integer = 1
                While i <= size
                    Dim currentAddin As COMAddIn = addinCollection.Item(i)
                    If currentAddin.ProgId = name Then
                        addIn = currentAddin
                        Exit While
                    Else
                        MarshalHelper.Release(currentAddin)
                        currentAddin = Nothing
                    End If
                    i += 1
                End While
                MarshalHelper.Release(addinCollection)
                addinCollection = Nothing
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error retrieving COM addin", ex, "name", name).Serialize(), ex))
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error retrieving COM addin", ex, "name", name).Serialize(), ex))
        End Try

        Return addIn
    End Function

    ''' <summary>
    ''' Disconnects every connected COM add-in whose ProgId is not in negativeList. It returns a
    ''' ProgId-to-True map of the ones it switched off, for RestorePPTComAddins to use later. Errors
    ''' are logged as warnings and whatever was collected up to that point is returned.
    ''' </summary>
    Public Function DisablePPTComAddins(ByVal ppt As Microsoft.Office.Interop.PowerPoint.Application, ByVal negativeList As List(Of String), ByRef log As HSLogger) As Dictionary(Of String, Boolean)
        Dim AddInList As New Dictionary(Of String, Boolean)
        Dim addinCollection As COMAddIns = Nothing

        Try
            addinCollection = ppt.COMAddIns
            If Not IsNothing(addinCollection) Then
                Dim size As Integer = addinCollection.Count()
                For i = 1 To size
                    Dim currentAddin As COMAddIn = addinCollection.Item(i)

                    If Not negativeList.Contains(currentAddin.ProgId) Then
                        If currentAddin.Connect Then
                            ' The entry is recorded before the disconnect is attempted, so it is
                            ' kept even if setting Connect fails. Dictionary.Add throws on a
                            ' repeated ProgId, and the catch then ends the scan.
                            AddInList.Add(currentAddin.ProgId, currentAddin.Connect)
                            SetPPTComAddinState(currentAddin, False, log)
                        End If
                    End If

                    MarshalHelper.Release(currentAddin)
                    currentAddin = Nothing
                Next
            End If
        Catch ex As Runtime.InteropServices.COMException
            log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error disabling COM addin states", ex).Serialize(), ex))
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error disabling COM addin states", ex).Serialize(), ex))
        Finally
            MarshalHelper.Release(addinCollection)
            addinCollection = Nothing
        End Try

        Return AddInList
    End Function

    ''' <summary>
    ''' Sets the Connect state of every add-in outside negativeList from comAddinConnectList. Pass
    ''' the dictionary from DisablePPTComAddins together with the same negativeList.
    ''' </summary>
    Public Sub RestorePPTComAddins(ByVal ppt As Microsoft.Office.Interop.PowerPoint.Application, ByVal negativeList As List(Of String), ByVal comAddinConnectList As Dictionary(Of String, Boolean), ByRef log As HSLogger)
        Dim addinCollection As COMAddIns = Nothing

        Try
            addinCollection = ppt.COMAddIns
            If Not IsNothing(addinCollection) Then
                Dim size As Integer = addinCollection.Count()
                For i = 1 To size
                    Dim currentAddin As COMAddIn = addinCollection.Item(i)

                    Dim connectState As Boolean
                    connectState = Nothing
                    ' When the ProgId is absent, TryGetValue leaves connectState False. Any add-in
                    ' not recorded by the disable call is therefore disconnected here, including
                    ' one that was connected in the meantime.
                    comAddinConnectList.TryGetValue(currentAddin.ProgId, connectState)

                    If Not negativeList.Contains(currentAddin.ProgId) Then
                        SetPPTComAddinState(currentAddin, connectState, log)
                    End If

                    MarshalHelper.Release(currentAddin)
                    currentAddin = Nothing
                Next
            End If
        Catch ex As Runtime.InteropServices.COMException
            log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error restoring COM addin states", ex).Serialize(), ex))
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error restoring COM addin states", ex).Serialize(), ex))
        Finally
            MarshalHelper.Release(addinCollection)
            addinCollection = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Logs before and after the assignment, so a failure shows the "prepared" entry with no "set"
    ''' entry. Errors are logged as warnings and not passed on, so callers keep looping.
    ''' </summary>
    Private Sub SetPPTComAddinState(ByRef targetAddin As COMAddIn, ByVal state As Boolean, ByRef log As HSLogger)
        Try
            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("COM addin state prepared", "progid", targetAddin.ProgId, "state", state).Serialize(), Nothing))
            targetAddin.Connect = state
            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("COM addin state set", "progid", targetAddin.ProgId, "state", state).Serialize(), Nothing))
        Catch ex As System.Runtime.InteropServices.COMException
            log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error setting COM addin state", ex, "progid", targetAddin.ProgId, "state", state).Serialize(), ex))
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error setting COM addin state", ex, "progid", targetAddin.ProgId, "state", state).Serialize(), ex))
        End Try
    End Sub

    ''' <summary>
    ''' Works like DisablePPTComAddins but for PowerPoint add-ins, keyed by Name and judged by the
    ''' Loaded tri-state. Every recorded value is True. One catch covers the whole loop, so an error
    ''' stops the scan.
    ''' </summary>
    Public Function DisablePPTAddins(ByVal ppt As Microsoft.Office.Interop.PowerPoint.Application, ByVal negativeList As List(Of String), ByRef log As HSLogger) As Dictionary(Of String, Boolean)
        Dim AddInList As New Dictionary(Of String, Boolean)
        Dim addinCollection As AddIns = Nothing
        Try
            addinCollection = ppt.AddIns
            ' A VB For loop reads addinCollection.Count once, at the start.
            For i = 1 To addinCollection.Count
                Dim currentAddin As PowerPoint.AddIn = addinCollection.Item(i)
                ' As for the COM add-ins: loaded add-ins outside negativeList are recorded and unloaded.
                If Not negativeList.Contains(currentAddin.Name) AndAlso currentAddin.Loaded = MsoTriState.msoTrue Then
                    AddInList.Add(currentAddin.Name, True)
                    SetPPTAddinState(currentAddin, False, log)
                End If
                MarshalHelper.Release(currentAddin)
            Next
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error disabling addin states", ex).Serialize(), ex))
        Finally
            MarshalHelper.Release(addinCollection)
        End Try
        Return AddInList
    End Function

    ''' <summary>
    ''' The counterpart of DisablePPTAddins: pass the dictionary it returned and the same
    ''' negativeList.
    ''' </summary>
    Public Sub RestorePPTAddins(ByVal ppt As Microsoft.Office.Interop.PowerPoint.Application, ByVal negativeList As List(Of String), ByVal addinLoadedList As Dictionary(Of String, Boolean), ByRef log As HSLogger)
        Dim addinCollection As AddIns = Nothing
        Try
            addinCollection = ppt.AddIns
            For i = 1 To addinCollection.Count
                Dim currentAddin As PowerPoint.AddIn = addinCollection.Item(i)
                Dim loadedState As Boolean = False
                ' As for the COM add-ins: an add-in missing from the dictionary ends up unloaded.
                addinLoadedList.TryGetValue(currentAddin.Name, loadedState)
                If Not negativeList.Contains(currentAddin.Name) Then SetPPTAddinState(currentAddin, loadedState, log)
                MarshalHelper.Release(currentAddin)
            Next
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Warning, New JSONLogEntryException("Error restoring addin states", ex).Serialize(), ex))
        Finally
            MarshalHelper.Release(addinCollection)
        End Try
    End Sub

    ''' <summary>
    ''' The Boolean is converted to MsoTriState, and True becomes -1, which is msoTrue. Failures are
    ''' logged at Error level, unlike the Warning level used for COM add-ins, and are not rethrown.
    ''' </summary>
    Private Sub SetPPTAddinState(ByRef pptAddin As PowerPoint.AddIn, ByVal state As Boolean, ByRef log As HSLogger)
        Try
            pptAddin.Loaded = state
            log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("COM addin state set", "name", pptAddin.Name, "state", state).Serialize(), Nothing))
        Catch ex As System.Runtime.InteropServices.COMException
            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error setting COM addin state", ex, "name", pptAddin.Name, "state", state).Serialize(), ex))
        Catch ex As Exception
            log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error setting COM addin state", ex, "name", pptAddin.Name, "state", state).Serialize(), ex))
        End Try
    End Sub

    ''' <summary>
    ''' Exports the slide as a JPG into a temp file, sized to the slide master's width and height
    ''' truncated to integers, then loads it into memory and deletes the file. Returns Nothing when
    ''' the wait for the file runs out.
    ''' </summary>
    Function GetSlideAsImage(ByVal s As Slide) As Image
        Dim tempName As String = IO.Path.GetTempFileName()

        Dim pres As Presentation = CType(s.Parent, Presentation)
        Dim img As Image = Nothing

        Dim SlideMaster As Master = pres.SlideMaster
        Dim success As Boolean = True
        Try
            Dim counter As Integer = 0
            s.Export(tempName, "JPG", CInt(SlideMaster.Width), CInt(SlideMaster.Height))
            ' Polls every 100 ms for at most 100 rounds, about ten seconds. Reaching exactly 100
            ' marks the export as failed.
            While Not IO.File.Exists(tempName) AndAlso Not FileFunctions.WriteAccess(tempName) AndAlso counter < 100
                Threading.Thread.Sleep(100)
                counter += 1
            End While
            If counter = 100 Then
                success = False
            End If
        Catch ex As Exception

        End Try


        If success Then
            ' this is to avoid locking the file
            Using stream = New IO.FileStream(tempName, IO.FileMode.Open, IO.FileAccess.Read)
                ' Image.FromStream needs its stream for the image's whole lifetime, so the image
                ' is copied into a new Bitmap before the Using block disposes the stream.
                img = New Bitmap(Image.FromStream(stream))
            End Using

            MarshalHelper.Release(SlideMaster)
            MarshalHelper.Release(pres)

            Try
                ' A failed delete of the temp file is ignored, and the image is still returned.
                IO.File.Delete(tempName)
            Catch ex As Exception

            End Try

            Return img
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the first shape whose Name equals shapeName. The caller owns the returned shape, and
    ''' every other shape inspected is released. An empty slide, or an error during the scan, yields
    ''' Nothing because blnDebug is never set and the message box never shows.
    ''' </summary>
    Public Function FindShapeByName(ByVal slide As Slide, ByVal shapeName As String) As Microsoft.Office.Interop.PowerPoint.Shape
        Dim blnDebug As Boolean

        Dim s As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        Dim shapeCollection As Microsoft.Office.Interop.PowerPoint.Shapes = slide.Shapes
        If slide Is Nothing OrElse shapeCollection.Count <= 0 Then
        Else
            Try

                Dim size As Integer = shapeCollection.Count()
                Dim i As Integer = 1
                While i <= size
                    Dim currentShape As Microsoft.Office.Interop.PowerPoint.Shape = shapeCollection.Item(i)
                    If currentShape.Name = shapeName Then
                        s = currentShape
                        Exit While
                    Else
                        MarshalHelper.Release(currentShape)
                        currentShape = Nothing
                    End If
                    i += 1
                End While
            Catch ex As Exception
                If blnDebug = True Then MsgBox(ex.Message)
            End Try
        End If
        MarshalHelper.Release(shapeCollection)
        shapeCollection = Nothing

        Return s
    End Function

    ''' <summary>
    ''' Same scan as FindShapeByName, but it matches on the shape Id and has no error handling, so
    ''' COM errors reach the caller.
    ''' </summary>
    Public Function FindShapeById(ByVal slide As Slide, ByVal id As Long) As Microsoft.Office.Interop.PowerPoint.Shape
        Dim s As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        Dim shapeCollection As Microsoft.Office.Interop.PowerPoint.Shapes = slide.Shapes
        Dim size As Integer = shapeCollection.Count()
        Dim i As Integer = 1
        While i <= size
            Dim currentShape As Microsoft.Office.Interop.PowerPoint.Shape = shapeCollection.Item(i)
            If currentShape.Id = id Then
                s = currentShape
                Exit While
            Else
                MarshalHelper.Release(currentShape)
                currentShape = Nothing
            End If
            i += 1
        End While
        MarshalHelper.Release(shapeCollection)
        shapeCollection = Nothing

        Return s
    End Function

    ''' <summary>
    ''' Shrinks the font of all the shape's text to the largest whole-step size that fits inside the
    ''' shape. The text is never enlarged. Word wrap is turned on and auto-size off so the shape
    ''' keeps its size and only the text reflows.
    ''' </summary>
    Public Sub FitTextToShape(ByVal shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal maxFontSize As Single, Optional ByRef log As HSLogger = Nothing)
        shape.TextFrame.WordWrap = MsoTriState.msoTrue
        shape.TextFrame2.AutoSize = MsoAutoSize.msoAutoSizeNone

        Dim left1, left2, left3, left4, top1, top2, top3, top4, h, w As Single

        'get dimensions of the shape
        Dim shapeWidth As Single = shape.Width
        Dim shapeHeight As Single = shape.Height
        Dim rotation As Single = shape.Rotation
        ' With rotation at 0, RotatedBounds gives axis-aligned corners, so the text can be
        ' compared with the unrotated width and height. The original rotation is put back at the
        ' end.
        shape.Rotation = 0

        Dim loopCount As Long = 0

        Dim leftBound, rightBound, initialFontSize As Single
        Dim tf As PowerPoint.TextFrame = shape.TextFrame
        Dim tr As PowerPoint.TextRange = tf.TextRange
        Dim textFont As PowerPoint.Font = tr.Font

        'use binary search strategy to find best fit
        initialFontSize = textFont.Size
        leftBound = 0.0F
        rightBound = textFont.Size

        Const maxLoops As Integer = 200

        ' Width is the gap between the first two corners and height the gap between the first and
        ' fourth, measured at the current font size.
        tr.RotatedBounds(left1, top1, left2, top2, left3, top3, left4, top4)

        w = Math.Abs(left2 - left1)
        h = Math.Abs(top4 - top1)

        'shortcut - if the size is already ok, don't fit anything
        If shapeWidth >= w AndAlso shapeHeight >= h Then
        Else

            While leftBound < rightBound AndAlso loopCount < maxLoops
                ' This tries the upper midpoint. Starting from 20 with bounds 0..20: 10 fits so
                ' left becomes 10, 15 fails so right becomes 14, then 12 and 13 are tried until
                ' the bounds meet. maxLoops caps the search at 200 rounds.
                textFont.Size = leftBound + CSng(Math.Ceiling((rightBound - leftBound) / 2.0#))
                tr.RotatedBounds(left1, top1, left2, top2, left3, top3, left4, top4)

                w = Math.Abs(left2 - left1)
                h = Math.Abs(top4 - top1)

                ' Fitting needs strict room here, while the shortcut above accepts an exact fit.
                If shapeWidth > w AndAlso shapeHeight > h Then
                    'fits
                    leftBound = textFont.Size
                Else
                    'doesnt fit
                    rightBound = textFont.Size - 1
                End If

                loopCount += 1

            End While

            'fallback if no fit is found
            textFont.Size = Math.Max(1, Math.Min(leftBound, rightBound))
            If textFont.Size = 0 Then textFont.Size = maxFontSize

            ' A log entry is written only when the size actually changed.
            If textFont.Size <> initialFontSize Then
                log.Log(New LogEntry(LoggingEventType.Information, New JSONLogEntryBase("Fitted font size to shape",
                    "Name", shape.Name,
                    "InitialFontSize", initialFontSize,
                    "FittedFontSize", textFont.Size).Serialize(), Nothing))
            End If
        End If

        MarshalHelper.Release(tf)
        MarshalHelper.Release(tr)
        MarshalHelper.Release(textFont)
        tf = Nothing
        tr = Nothing
        textFont = Nothing

        shape.Rotation = rotation

    End Sub

    ''' <summary>
    ''' Writes a key/value pair into the tag of a vsto ctrl.
    ''' The keys in the tags are always converted to uppercases
    ''' so they are case insensitive
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="k">tagname to write</param>
    ''' <param name="v">tagvalue to write</param>
    ''' <remarks></remarks>
    Public Sub WriteTag(ByRef s As PowerPoint.Shape, ByVal k As String, ByVal v As String)
        ' The existing tag is deleted first so Add always writes a fresh value under the
        ' upper-cased key. A Nothing shape or key does nothing.
        If Not IsNothing(s) AndAlso Not IsNothing(k) Then
            Dim t = s.Tags
            t.Delete(k.ToUpper)
            t.Add(k.ToUpper, v)
            MarshalHelper.Release(t)

        End If
    End Sub

    ''' <summary>
    ''' Deletes every tag on the shape whose name starts with prefix. StartsWith is case-sensitive
    ''' and WriteTag stores upper-case names, so the prefix must be upper case to match tags written
    ''' there.
    ''' </summary>
    Public Sub RemoveAllTagsStartingWith(ByRef s As PowerPoint.Shape, ByVal prefix As String)
        If Not IsNothing(s) Then
            Dim t = s.Tags
            ' Walking from the last index down means a delete only shifts tags that have already
            ' been checked.
            For i As Integer = t.Count To 1 Step -1
                Dim name As String = t.Name(i)
                If name.StartsWith(prefix) Then
                    t.Delete(name)
                End If
            Next
            MarshalHelper.Release(t)
        End If
    End Sub

    ''' <summary>
    ''' Reads a value from a shape-tag by key
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="k">Keyname to search for</param>
    ''' <returns>Keyvalue</returns>
    ''' <remarks></remarks>
    Public Function ReadTag(ByRef s As PowerPoint.Shape, ByVal k As String) As String
        ' Returns Nothing for a Nothing shape or key. Otherwise it returns whatever the Tags
        ' indexer gives for k, which is passed as is and not upper-cased.
        ReadTag = Nothing
        If Not IsNothing(s) AndAlso Not IsNothing(k) Then
            Dim t = s.Tags
            ReadTag = t(k)
            MarshalHelper.Release(t)
        End If
    End Function

    ''' <summary>
    ''' Writes a key/value pair into the tag of a vsto ctrl.
    ''' The keys in the tags are always converted to uppercases
    ''' so they are case insensitive
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="k">tagname to write</param>
    ''' <param name="v">tagvalue to write</param>
    ''' <remarks></remarks>
    Public Sub WriteTag(ByRef s As Slide, ByVal k As String, ByVal v As String)
        ' Slide version of the shape WriteTag, with the same delete-then-add step and the same
        ' upper-cased key.
        If Not IsNothing(s) AndAlso Not IsNothing(k) Then
            Dim t = s.Tags
            t.Delete(k.ToUpper)
            t.Add(k.ToUpper, v)
            MarshalHelper.Release(t)
        End If
    End Sub

    ''' <summary>
    ''' Slide version of the shape routine: a reverse scan with a case-sensitive prefix match.
    ''' </summary>
    Public Sub RemoveAllTagsStartingWith(ByRef s As Slide, ByVal prefix As String)
        If Not IsNothing(s) Then
            Dim t = s.Tags
            For i As Integer = t.Count To 1 Step -1
                Dim name As String = t.Name(i)
                If name.StartsWith(prefix) Then
                    t.Delete(name)
                End If
            Next
            MarshalHelper.Release(t)

        End If
    End Sub

    ''' <summary>
    ''' Reads a value from a slide-tag by key
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="k">Keyname to search for</param>
    ''' <returns>Keyvalue</returns>
    ''' <remarks></remarks>
    Public Function ReadTag(ByRef s As Slide, ByVal k As String) As String
        ReadTag = Nothing
        If Not IsNothing(s) AndAlso Not IsNothing(k) Then
            Dim t = s.Tags
            ReadTag = t(k)
            MarshalHelper.Release(t)
        End If
    End Function

    ''' <summary>
    ''' Writes a key/value pair into the tag of a vsto ctrl.
    ''' The keys in the tags are always converted to uppercases
    ''' so they are case insensitive
    ''' </summary>
    ''' <param name="p"></param>
    ''' <param name="k">tagname to write</param>
    ''' <param name="v">tagvalue to write</param>
    ''' <remarks></remarks>
    Public Sub WriteTag(ByRef p As Presentation, ByVal k As String, ByVal v As String)
        If Not IsNothing(p) AndAlso Not IsNothing(k) Then
            Dim t = p.Tags
            t.Delete(k.ToUpper)
            t.Add(k.ToUpper, v)
            MarshalHelper.Release(t)
        End If
    End Sub

    ''' <summary>
    ''' Presentation version of the shape routine: a reverse scan with a case-sensitive prefix
    ''' match.
    ''' </summary>
    Public Sub RemoveAllTagsStartingWith(ByRef p As Presentation, ByVal prefix As String)
        If Not IsNothing(p) Then
            Dim t = p.Tags
            For i As Integer = t.Count To 1 Step -1
                Dim name As String = t.Name(i)
                If name.StartsWith(prefix) Then
                    t.Delete(name)
                End If
            Next
            MarshalHelper.Release(t)
        End If
    End Sub

    ''' <summary>
    ''' Reads a value from a presentation-tag by key
    ''' </summary>
    ''' <param name="p"></param>
    ''' <param name="k">Keyname to search for</param>
    ''' <returns>Keyvalue</returns>
    ''' <remarks></remarks>
    Public Function ReadTag(ByRef p As Presentation, ByVal k As String) As String
        ReadTag = Nothing
        If Not IsNothing(p) AndAlso Not IsNothing(k) Then
            Dim t = p.Tags
            ReadTag = t(k)
            MarshalHelper.Release(t)
        End If
    End Function

    ''' <summary>
    ''' Adds rows and columns to the table until
    ''' they match the range given.
    ''' </summary>
    ''' <param name="t"></param>
    ''' <param name="source"></param>
    ''' <remarks></remarks>
    Public Sub AdaptTableRowsAndColumns(ByRef t As Table, ByRef source As Excel.Range)
        ' Only appends rows and columns until the table is at least as large as the Excel range. A
        ' table already larger than the range is left as it is.
        Dim targetRowCollection As Rows = t.Rows
        Dim targetColumnCollection As Columns = t.Columns
        Dim sourceRowCollection As Excel.Range = source.Rows
        Dim sourceColumnCollection As Excel.Range = source.Columns

        Dim targetRowCount As Integer = sourceRowCollection.Count
        Dim targetColumnCount As Integer = sourceColumnCollection.Count
        While targetRowCollection.Count < targetRowCount
            targetRowCollection.Add()
        End While

        While targetColumnCollection.Count < targetColumnCount
            targetColumnCollection.Add()
        End While

        MarshalHelper.Release(sourceRowCollection)
        MarshalHelper.Release(sourceColumnCollection)
        MarshalHelper.Release(targetRowCollection)
        MarshalHelper.Release(targetColumnCollection)
    End Sub

    ''' <summary>
    ''' <returns>slide by id or nothing</returns>
    ''' </summary>
    ''' <param name="slides"></param>
    ''' <param name="slideID"></param>
    ''' <returns></returns>
    Public Function GetSlideBySlideId(ByRef slides As Microsoft.Office.Interop.PowerPoint.Slides, ByVal slideID As Integer) As Microsoft.Office.Interop.PowerPoint.Slide
        ' Looks a slide up by its SlideID, which stays fixed as slides move, unlike the index. The
        ' match is returned unreleased for the caller to own, and Nothing is returned when no
        ' slide matches.
        For i As Integer = 1 To slides.Count
            Dim localSlide As Slide = slides.Item(i)
            If localSlide.SlideID = slideID Then
                Return localSlide
            End If
            MarshalHelper.Release(localSlide)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Passes the presentation's Slides collection to the overload below, which releases it when
    ''' done.
    ''' </summary>
    Public Sub SortSlidesByTag(ByVal pres As Presentation, ByVal SortValueTag As String, ByVal dir As System.ComponentModel.ListSortDirection, Optional ByVal startSlideIndex As Integer = 1, Optional ByVal endSlideIndex As Integer = Integer.MaxValue)

        SortSlidesByTag(pres.Slides, SortValueTag, dir, startSlideIndex, endSlideIndex)
    End Sub

    ''' <summary>
    ''' Reorders the slides from startSlideIndex to endSlideIndex by the value of one tag. Each
    ''' slide is remembered by SlideID, because indexes change while slides are moved.
    ''' </summary>
    Public Sub SortSlidesByTag(ByVal slides As Microsoft.Office.Interop.PowerPoint.Slides, ByVal SortValueTag As String, ByVal dir As System.ComponentModel.ListSortDirection, Optional ByVal startSlideIndex As Integer = 1, Optional ByVal endSlideIndex As Integer = Integer.MaxValue)
        Dim lst As New List(Of KeyValuePair(Of Object, Integer))
        ' The default Integer.MaxValue is cut down to the last slide. startSlideIndex is used as
        ' given.
        endSlideIndex = Math.Min(endSlideIndex, slides.Count)
        For i As Integer = startSlideIndex To endSlideIndex
            Dim localSlide As Slide = slides.Item(i)
            ' Numeric keys are compared as numbers and come before text keys. A slide without the
            ' tag gets a Nothing key.
            lst.Add(New KeyValuePair(Of Object, Integer)(CStr(ReadTag(localSlide, SortValueTag)), localSlide.SlideID))
            MarshalHelper.Release(localSlide)
        Next

        If dir = System.ComponentModel.ListSortDirection.Ascending Then
            ' Ascending: numeric keys first, compared as numbers, then text keys in text order.
            ' For keys "10", "9" and "b" the result is "9", "10", "b".
            lst = (From item In lst Order By Not IsNumeric(item.Key), If(IsNumeric(item.Key), CDbl(item.Key), 0), item.Key).ToList()
        Else
            ' Each sort key is reversed, so here text keys come first in descending order,
            ' followed by numeric keys from largest to smallest.
            lst = (From item In lst Order By Not IsNumeric(item.Key) Descending, If(IsNumeric(item.Key), CDbl(item.Key), 0) Descending, item.Key Descending).ToList()
        End If

        For Each kvp In lst
            ' Moving each slide in sorted order to the last position of the range builds the order
            ' from the front. For keys C, A, B: moving A gives C, B, A; moving B gives C, A, B;
            ' moving C gives A, B, C.
            Call GetSlideBySlideId(slides, kvp.Value).MoveTo(endSlideIndex)
        Next
        ' The collection passed in is released here, so a caller must not use its own reference to
        ' it afterwards.
        MarshalHelper.Release(slides)
    End Sub

End Module
