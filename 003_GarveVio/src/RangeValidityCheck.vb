' Checks address strings typed by the user against the workbook returned by WBCallBack and gives
' each one a RangeValidity verdict. A DispatcherTimer ticks once a second and keeps cached
' worksheet names, chart names, named ranges and ListObjects roughly current, but only while the
' workbook's first window is Excel's active window. RangeIsValid relies on AddressExists, which
' tests sheet addresses against the cached names and a regex before it touches the workbook. If
' that fails, AddressExists tries structured references, named ranges and table names. The timer
' runs only after StartCheck.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Excel = Microsoft.Office.Interop.Excel

Public Class RangeValidityCheck
    ''' <summary>
    ''' Negative values are warnings or errors and positive values mean success, so callers can
    ''' compare a result against zero.
    ''' </summary>
    Public Enum RangeValidity
        OK = 1
        Unclear = 0 'e.g. Named Range that cannot be validated
        Failure = -1
        Missing = -2 'Cell Content is missing
        FormulaOverwriteWarning = -3
        EmptyCellWarning = -4
        ReferenceToRangeRequiredWarning = -5
    End Enum

    Public Enum CellContentDesiredState
        NotSet
        NoFormula
        NotEmpty
    End Enum

    Public Enum CellContentActualState
        NotSet
        Empty
        Formula
        Value
    End Enum

    Public Event Workbook_Closed()
#Region "Performance"
    ''' <summary>
    ''' Shared by every instance, so each new instance turns ticking back on for all of them.
    ''' </summary>
    Public Shared RefreshRunning As Boolean

    Private m_WorksheetNames As List(Of String)
    Private m_ChartNames As List(Of String)
    ''' <summary>
    ''' Stays Nothing until RefreshNames runs. The first active tick triggers that run because
    ''' m_lastWbNamesCount starts at -1.
    ''' </summary>
    Private m_NamedRanges As List(Of NamedRangePlus) 'global variable, as clear isn't working, if a name was created and not deleted
    Private m_ListObjects As New List(Of ListObjectPlus)
    Private m_allowSpillRange As Boolean


    Private m_refreshTimer As Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Number of seconds between reloads of the cached sheet and chart name lists. The constructor
    ''' derives it from the timer interval.
    ''' </summary>
    Private ReadOnly m_refreshReloadWorkbookNamesIntervalSeconds As Integer
    Private m_lastWorkbookNamesRefreshCharts As Date
    Private m_lastWorkbookNamesRefreshSheets As Date

    Private m_dirty As Boolean

    ''' <summary>
    ''' Holds ListObject names, not addresses. The tick and RefreshListObjects fill and empty it,
    ''' and a HashSet keeps each name only once.
    ''' </summary>
    Private ReadOnly m_dirtyListObjects As New HashSet(Of String)

    ''' <summary>
    ''' Name count seen at the last RefreshNames. It starts at -1, which no real count can equal, so
    ''' the first comparison always forces a refresh.
    ''' </summary>
    Private m_lastWbNamesCount As Integer = -1


    Public Property WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate
    ''' <summary>
    ''' Adds the name only when the COM type name matches Worksheet, so chart sheets passed in are
    ''' ignored.
    ''' </summary>
    Private Sub NewSheet(ByVal Sh As Object)
        If TypeName(Sh).Equals(GetType(Excel.Worksheet).Name) Then
            m_WorksheetNames.Add(CType(Sh, Excel.Worksheet).Name)
        End If
    End Sub

    Private Sub NewChart(ByVal Sh As Object)
        If TypeName(Sh).Equals(GetType(Excel.Chart).Name) Then
            m_ChartNames.Add(CType(Sh, Excel.Chart).Name)
        End If
    End Sub


    ''' <summary>
    ''' Marks a table dirty only when the changed range overlaps its header row, because only header
    ''' edits change its column list. Any COM or other error is swallowed and leaves the set
    ''' unchanged.
    ''' </summary>
    Private Sub SetListObjectDirty(ByVal o As Object, ByVal rng As Excel.Range)
        Try
            Dim ws As Excel.Worksheet = CType(o, Excel.Worksheet)
            If Not IsNothing(rng.ListObject) Then
                'a listObject Address on the same worksheet was changed
                Dim lo As Excel.ListObject = rng.ListObject
                If Not IsNothing(lo.HeaderRowRange) Then
                    Dim app As Excel.Application = lo.Application
                    If Not IsNothing(app.Intersect(rng, lo.HeaderRowRange)) Then
                        'listObject Headers were changed

                        'so the ListObject is now dirty, save it to the list
                        If Not m_dirtyListObjects.Contains(lo.Name) Then
                            m_dirtyListObjects.Add(lo.Name)
                        End If
                    End If
                    MarshalHelper.Release(app)
                End If
                MarshalHelper.Release(lo)
            End If
            MarshalHelper.Release(ws)
        Catch ex As COMException
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Asks the callback again on every access, so each use reflects whatever workbook it returns
    ''' at that moment. Without a callback the result is Nothing.
    ''' </summary>
    Public ReadOnly Property WB As Excel.Workbook
        Get
            If Not IsNothing(WBCallBack) Then
                Return WBCallBack.Invoke()
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Sub New(ByVal allowSpillRange As Boolean)
        m_allowSpillRange = allowSpillRange

        m_refreshTimer = New Windows.Threading.DispatcherTimer
        AddHandler m_refreshTimer.Tick, AddressOf RefreshTimer_Tick
        m_refreshTimer.Interval = New System.TimeSpan(0, 0, 1)
        ' With the 1 second interval this gives 1 × 10 = 10 seconds between reloads of the name
        ' caches.
        m_refreshReloadWorkbookNamesIntervalSeconds = m_refreshTimer.Interval.TotalSeconds * 10
        ' Because the timestamps start at Now, the sheet and chart caches are not reloaded until
        ' 10 seconds have passed.
        m_lastWorkbookNamesRefreshCharts = Now
        m_lastWorkbookNamesRefreshSheets = Now
        RefreshRunning = True
    End Sub
    Private Sub RefreshTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim m_wnd As Excel.Window = Nothing
        Dim m_wndActive As Excel.Window = Nothing
        Dim m_xlapp As Excel.Application = Nothing
        Dim m_bApplicationActive As Boolean = False

        If RefreshRunning Then


            ' While the timer runs and no workbook is available, this event is raised again on
            ' every tick.
            If IsNothing(WB) Then
                'WB is closed
                RaiseEvent Workbook_Closed()
            Else
                Try
                    m_wnd = WB.Windows(1)
                    m_xlapp = WB.Application
                    m_wndActive = m_xlapp.ActiveWindow

                    ' Any failing COM call in this block leaves the flag False, and the rest of
                    ' the tick is then skipped.
                    m_bApplicationActive = (m_wndActive.Hwnd = m_wnd.Hwnd)
                Catch ex As Exception
                End Try
                ' The window and application references are released whether or not the comparison
                ' succeeded.
                MarshalHelper.Release(m_wnd)
                MarshalHelper.Release(m_wndActive)
                MarshalHelper.Release(m_xlapp)
                Try
                    If m_bApplicationActive Then
                        Dim wbNames As Excel.Names = Nothing

                        Try
                            wbNames = WB.Names

                            If Not IsNothing(wbNames) Then
                                'check if the number of names in the wb has changed, to see if it is necessary 
                                If m_lastWbNamesCount <> wbNames.Count Then
                                    RefreshNames()
                                End If
                            End If
                        Catch ex As Exception

                        Finally
                            MarshalHelper.Release(wbNames)
                        End Try

                        If TypeName(WB.ActiveSheet).Equals(GetType(Excel.Worksheet).Name) Then
                            'if changes were made on the Worksheet, the new & changed ListObjects need to be added/updated to the list m_ListObjects 
                            'check for changes


                            'for new Listobjects, create a new listobject, otherwise no information is updated, so the listObject can never 
                            'be temporarily invalid, and later become valid. 

                            Dim llo As New List(Of ListObjectPlus)
                            Try


                                ' If this call fails, llo stays the empty list, so no tables are
                                ' treated as new.
                                llo = ListObjectFunctions.GetListObjectPluses(CType(WB.ActiveSheet, Excel.Worksheet), False)
                            Catch ex As Exception

                            End Try

                            ' The comparer decides what counts as already cached. Every table on
                            ' the active sheet that it doesn't match is added to the cache and
                            ' marked dirty so its columns get loaded below.
                            Dim newListObjects As List(Of ListObjectPlus) = llo.Except(m_ListObjects, New ListObjectPlusComparer).ToList
                            newListObjects.ForEach(Sub(a)
                                                       m_dirtyListObjects.Add(a.Name)
                                                       m_ListObjects.Add(a)

                                                   End Sub)

                        ElseIf TypeName(WB.ActiveSheet).Equals(GetType(Excel.Chart).Name) Then
                        End If

                        ' Both dirty markers are cleared after one refresh, so a burst of changes
                        ' is processed once.
                        If m_dirty OrElse m_dirtyListObjects.Count > 0 Then
                            RefreshListObjects()
                            m_dirty = False
                            m_dirtyListObjects.Clear()
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the named-range cache and stores the current name count for the tick to compare
    ''' against. If anything fails, the previous list and count stay in place.
    ''' </summary>
    Public Sub RefreshNames()
        If Not IsNothing(WB) Then
            Try
                m_NamedRanges = RangeFunctions.GetNamedRangesList(WB, True)
                Dim names As Excel.Names = Nothing
                names = WB.Names
                m_lastWbNamesCount = names.Count
                MarshalHelper.Release(names)
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' For each dirty name, a table missing from the cache is loaded fresh, and a cached one only
    ''' gets its ListColumns replaced. If m_dirty is set, the whole cache is then rebuilt from the
    ''' workbook.
    ''' </summary>
    Public Sub RefreshListObjects()
        If Not IsNothing(WB) Then
            For Each listObjectAddress As String In m_dirtyListObjects
                'if there is no listobject, create a new one
                Dim listObject As ListObjectPlus = m_ListObjects.Find(Function(lop As ListObjectPlus) lop.Name = listObjectAddress)

                If IsNothing(listObject) Then
                    m_ListObjects.Add(ListObjectFunctions.GetListObjectPlus(WB, listObjectAddress))
                End If

                If Not IsNothing(listObject) Then
                    'but refresh it with the most recent ListColumns

                    Try
                        ' The lookup first uses the cached worksheet name. If that throws, it
                        ' falls back to a lookup by table name alone.
                        listObject.ListColumns = ListObjectFunctions.GetListColumnPluses(WB, listObject.WorksheetName, listObjectAddress)
                    Catch ex As Exception
                        listObject.ListColumns = ListObjectFunctions.GetListColumnPluses(WB, listObjectAddress)
                    End Try
                End If

            Next
            If m_dirty Then
                m_ListObjects = ListObjectFunctions.GetListObjectPluses(WB, True)
            End If
        End If
    End Sub

    Public Sub StartCheck()
        m_refreshTimer.Start()
    End Sub
    Public Sub StopCheck()
        m_refreshTimer.Stop()
    End Sub
    ''' <summary>
    ''' Looks only at the top-left cell. A formula wins over a value, so a cell holding a formula
    ''' reports Formula even when it shows a result. A Nothing range counts as Empty.
    ''' </summary>
    Private Function GetCellContentActualState(ByVal rng As Excel.Range) As CellContentActualState
        If IsNothing(rng) Then
            GetCellContentActualState = CellContentActualState.Empty
        ElseIf CBool(CType(rng.Cells(1, 1), Excel.Range).HasFormula) Then
            GetCellContentActualState = CellContentActualState.Formula
        ElseIf Not IsNothing(CType(rng.Cells(1, 1), Excel.Range).Value) Then
            GetCellContentActualState = CellContentActualState.Value
        Else
            GetCellContentActualState = CellContentActualState.Empty
        End If
    End Function

    ''' <summary>
    ''' Order of checks: null input throws, blank input gives Missing, then a found address is
    ''' checked for cell content. An unfound address is retried as a chart or a pivot field. For
    ''' example, an existing "Sheet1!A1" holding a formula with NoFormula requested gives
    ''' FormulaOverwriteWarning.
    ''' </summary>
    Public Function RangeIsValid(ByVal address As String, ByVal desiredCellContentState As CellContentDesiredState, ByVal referenceToRangeRequired As Boolean, Optional ByVal DelimSheet As String = "!", Optional ByVal DelimLeft As String = "<<", Optional ByVal DelimRight As String = ">>") As RangeValidity
        Dim tempRng As Excel.Range
        Dim cellContent As CellContentActualState
        If IsNothing(address) Then Throw New ArgumentNullException("address")

        If address.Trim = vbNullString Then
            RangeIsValid = RangeValidity.Missing
        ElseIf AddressExists(address.Trim) Then
            ' The cells are read only when a content check is requested. With NotSet, any existing
            ' address is OK.
            If desiredCellContentState > CellContentDesiredState.NotSet Then
                tempRng = RangeFunctions.GetRangeFromString(WB, address.Trim)

                cellContent = GetCellContentActualState(tempRng)

                If desiredCellContentState = CellContentDesiredState.NoFormula AndAlso cellContent = CellContentActualState.Formula Then
                    RangeIsValid = RangeValidity.FormulaOverwriteWarning

                ElseIf desiredCellContentState = CellContentDesiredState.NotEmpty AndAlso cellContent = CellContentActualState.Empty Then
                    RangeIsValid = RangeValidity.EmptyCellWarning
                Else
                    RangeIsValid = RangeValidity.OK
                End If
            Else
                RangeIsValid = RangeValidity.OK
            End If

        Else
            ' An address without "!", or one that doesn't resolve to a chart, must resolve to a
            ' pivot field, or the result is Failure. A resolved chart or pivot field is not a cell
            ' range, which is why referenceToRangeRequired then gives a warning.
            If Not address.Contains("!") OrElse IsNothing(RangeFunctions.GetChartFromString(WB, address)) Then
                'located in this workbook
                If IsNothing(PivotTableFunctions.GetPivotFieldInWorkbook(WB, address, DelimSheet, DelimLeft, DelimRight)) Then
                    RangeIsValid = RangeValidity.Failure
                    Exit Function
                End If
            End If
            If referenceToRangeRequired Then
                RangeIsValid = RangeValidity.ReferenceToRangeRequiredWarning
            Else
                RangeIsValid = RangeValidity.OK
            End If


        End If
    End Function

    ''' <summary>
    ''' Sheet-qualified input is checked against the sheet and chart caches. Anything still
    ''' unresolved is tried as a structured reference, then as a named range, then as a table name,
    ''' each by exact name match.
    ''' </summary>
    Public Function AddressExists(ByVal input As String) As Boolean
        AddressExists = False
        Dim exists As Boolean = False

        'avoid opening the WB for some addresses
        If input = vbNullString Then
            AddressExists = False
        Else
            If input.Contains("!") Then
                'the input refers to a Worksheet or if it is a named range, not.

                Dim sheetName As String
                sheetName = RangeFunctions.GetWorksheetNameFromString(input)

                ' Dollar signs are stripped, so "$A$1" and "A1" are checked the same way.
                Dim rng As String = RangeFunctions.GetAddressFromString(input).Replace("$", "")

                ' A sheet name with no cell part, such as "Chart1!", is treated as a chart sheet
                ' reference. This branch returns directly and never reaches the named-range
                ' fallback.
                If rng = vbNullString AndAlso sheetName <> vbNullString Then
                    'reload the Chartnames in 10 second intervals for Performance
                    If m_lastWorkbookNamesRefreshCharts.AddSeconds(m_refreshReloadWorkbookNamesIntervalSeconds).CompareTo(Now) < 0 Then
                        m_ChartNames = WorksheetFunctions.GetChartNameList(WB)
                        m_lastWorkbookNamesRefreshCharts = Now
                    End If

                    If m_ChartNames.Contains(sheetName) Then
                        If WorkbookFunctions.ChartsheetExists(WB, sheetName) Then
                            AddressExists = True
                            Exit Function
                        Else
                            ' A cached chart name whose sheet no longer exists is dropped, so the
                            ' stale name is not trusted again before the next reload.
                            m_ChartNames.Remove(sheetName)
                            AddressExists = False
                            Exit Function
                        End If
                    Else
                        AddressExists = False
                        Exit Function
                    End If
                Else


                    'reload the sheetnames in 10 second intervals for Performance
                    If m_lastWorkbookNamesRefreshSheets.AddSeconds(m_refreshReloadWorkbookNamesIntervalSeconds).CompareTo(Now) < 0 Then
                        m_WorksheetNames = WorksheetFunctions.GetSheetNameList(WB)
                        m_lastWorkbookNamesRefreshSheets = Now
                    End If

                    If m_WorksheetNames.Contains(sheetName) AndAlso AddressSyntaxCheck(rng, m_allowSpillRange) Then 'if the worksheet values treated as an addresses, they can return errors, so they need to be checked before in the "Addresssyntaxcheck"
                        If WorkbookFunctions.WorksheetExists(WB, sheetName) Then

                            Dim ws As Excel.Worksheet = Nothing

                            Try
                                ws = CType(WB.Worksheets(sheetName), Excel.Worksheet) 'we converted the input, so we do not need the absolute reference anymore.

                                Dim wsRng As Excel.Range = Nothing
                                Try
                                    ' If Range throws, wsRng stays Nothing and the Finally block
                                    ' records that the address does not exist.
                                    wsRng = ws.Range(rng)
                                Catch ex As Exception
                                Finally

                                    exists = Not IsNothing(wsRng)
                                    MarshalHelper.Release(wsRng)
                                End Try
                            Catch ex As Exception

                            Finally
                                MarshalHelper.Release(ws)
                            End Try
                        Else
                            ' The worksheet is gone, so its stale cached name is removed.
                            m_WorksheetNames.Remove(sheetName)
                        End If


                    End If
                End If
            End If
            If Not exists Then
                ' A table reference has the form Name[Column] or Name[[Start]:[End]], and the text
                ' before the first "[" is taken as the table name.
                If input.Contains("[") Then 'Then the input is a structured range
                    ' - full formula: ListObjectName[ColumnName] OR ListObjectName[[#This Row],[ColumnName]], if the structured range is in the same row
                    Dim listObjectNameString As String = input.Substring(0, input.IndexOf("["))
                    Dim listObject As ListObjectPlus
                    'Check if the Listobject name belongs to any excel ListObject
                    '- "[" is necessary to differ between structured ranges and named ranges
                    listObject = m_ListObjects.FirstOrDefault(Function(lop As ListObjectPlus) lop.Name = listObjectNameString)

                    If Not IsNothing(listObject) Then
                        Dim StartColumn As String
                        Dim EndColumn As String
                        ' Example: "Sales[[Start]:[End]]" has "[[" at index 5 and the first "]" at
                        ' 12, so StartColumn is the substring from 7 of length 12-5-2=5, "Start".
                        ' "]:[" sits at 12 and "]]" at 18, so EndColumn has length 18-12-3=3,
                        ' "End". "T[[#This Row],[Col]]" has no "]:[" and falls to the branch
                        ' below, giving "Col".
                        If input.Contains("[[") AndAlso input.Contains("]:[") AndAlso input.Contains("]]") Then
                            StartColumn = (input.Substring(input.IndexOf("[[", 0) + 2, input.IndexOf("]") - input.IndexOf("[[", 0) - 2))
                            EndColumn = (input.Substring(input.IndexOf("]:[", 0) + 3, input.IndexOf("]]", 0) - input.IndexOf("]:[", 0) - 3))

                        Else
                            ' Takes everything after the last "[" and removes every "]", e.g.
                            ' "Sales[Amount]" gives "Amount".
                            StartColumn = (input.Substring(input.LastIndexOf("[") + 1).Replace("]", ""))
                            EndColumn = StartColumn
                        End If

                        Dim Col As ListColumnPlus = Nothing
                        Dim EndCol As ListColumnPlus = Nothing

                        If StartColumn <> vbNullString Then
                            Col = listObject.ListColumns.FirstOrDefault(Function(loc) loc.Name = StartColumn)
                        End If
                        If EndColumn <> vbNullString Then
                            EndCol = listObject.ListColumns.FirstOrDefault(Function(loc) loc.Name = EndColumn)
                        End If

                        ' The reference exists only when the start column is found in the cached
                        ' columns. An empty start column therefore always fails.
                        exists = Not IsNothing(Col) AndAlso (Not IsNothing(EndCol) OrElse EndColumn = vbNullString)
                    End If

                End If

                ' Used for any input the earlier checks did not confirm, including sheet addresses
                ' that failed.
                If Not exists Then exists = m_NamedRanges.Exists(Function(nrp As NamedRangePlus) nrp.Name = input)

                If Not exists Then exists = m_ListObjects.Exists(Function(lop As ListObjectPlus) lop.Name = input)

            End If

            Return exists
        End If
    End Function

    ''' <summary>
    ''' Accepts one or more comma-separated cells or cell:cell areas written in upper-case letters,
    ''' with optional "$" signs. With spill ranges allowed, "#" may follow the first cell of an
    ''' item, so "A1#" and "B2#, C3:D4" pass. Without it, "A1#" fails, and "a1" fails in both cases.
    ''' </summary>
    Public Function AddressSyntaxCheck(ByVal address As String, ByVal allowSpillRange As Boolean) As Boolean
        If allowSpillRange Then
            Return New Regex("^\$?[A-Z]+\$?\d+#?(?::\$?[A-Z]+\$?\d+)?(?:,\s*(?:\$?[A-Z]+\$?\d+#?(?::\$?[A-Z]+\$?\d+)?))*$").IsMatch(address)
        Else
            Return New Regex("^\$?[A-Z]+\$?\d+(?::\$?[A-Z]+\$?\d+)?(?:,\s*(?:\$?[A-Z]+\$?\d+(?::\$?[A-Z]+\$?\d+)?))*$").IsMatch(address)
        End If
    End Function
#End Region
End Class
