' Lets the user pick an Excel table, and optionally one of its columns, from two filterable grids,
' and exposes the choice as a string such as Sales or Sales[Amount]. Setting WBCallBack loads the
' tables of the workbook it returns. Choosing a table reloads the column grid. Typing in either
' filter box rebuilds the visible list and keeps the previous selection when it still matches.
' Each grid's selection is mirrored into an EntriesSelected collection through a binder, and
' SetSelectedItemAsValue reads those collections back into the value. Refreshes switch off
' _selectionChangeEnabled so that SelectionChanged is raised only once the lists agree with each
' other.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives
Imports GarveVio.ListObjectFunctions
Imports Microsoft.Office.Interop
Imports System.Windows.Controls
Imports GarveVio

Partial Public Class TablePick : Inherits UserControlLocalizable : Implements INotifyPropertyChanged

    ''' <summary>
    ''' SelectionChanged is Raised when the Selection is changed, when all changes are ready to be read.
    ''' </summary>
    Public Shadows Event SelectionChanged As SelectionChangedEventHandler
    Public Shadows Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Public Event InsertCalled(sender As Object, e As StringEventArgs)
    ''' <summary>
    ''' While False, both grid selection handlers do nothing, so no SelectionChanged is raised and
    ''' nothing is highlighted in Excel; RefreshData and ClearSelection turn it off for their
    ''' duration and back on at the end.
    ''' </summary>
    Private _selectionChangeEnabled As Boolean = True
    ''' <summary>
    ''' Read by the table grid's handler to decide whether to scroll to and highlight the chosen
    ''' table in Excel; RefreshSelectedLop lowers it only while it adds a table whose value also
    ''' names a column.
    ''' </summary>
    Private _selectionChangeHighlightExcelRangeEnabled As Boolean = True
    ''' <summary>
    ''' Kept as fields so each binder object stays referenced after Bind; a new one is created on
    ''' every refresh of its grid.
    ''' </summary>
    Private BinderLop As DataGridSelectedItemsBinder
    Private BinderLcp As DataGridSelectedItemsBinder
    Private _WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate

    Public Property WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate
        Get
            Return _WBCallBack
        End Get
        Set(ByVal value As ExcelCallBackHelper.GetWorkbookDelegate)
            _WBCallBack = value
            ' Assigning a callback immediately reloads all tables; RefreshData does nothing while
            ' the callback returns Nothing.
            RefreshData()
        End Set
    End Property

    ReadOnly Property WB As Excel.Workbook
        Get
            If Not IsNothing(WBCallBack) Then
                ' The callback is invoked on every read, so each use of WB, including those inside
                ' the background highlight tasks, gets whatever workbook it returns at that
                ' moment.
                Return WBCallBack.Invoke
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Saves the value of this Control
    ''' </summary>
    ''' <returns></returns>
    Public Property Value As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
            Dim selectedLop As String = Nothing
            Dim selectedLcp As String = Nothing

            ' Splits the value at the first [ and the first ]: Sales[Amount] gives table Sales and
            ' column Amount, while Sales gives table Sales and no column.
            If Not IsNothing(value) AndAlso value.Contains("[") Then
                selectedLop = value.Substring(0, value.IndexOf("["))
                selectedLcp = value.Substring(value.IndexOf("[") + 1, value.IndexOf("]") - value.IndexOf("[") - 1)
            ElseIf Not IsNothing(value) Then
                selectedLop = value
            End If

            ' Table highlighting is requested only when no column was given, so Sales highlights
            ' the table and Sales[Amount] does not. In VB an empty string compares equal to
            ' Nothing, so Sales[] counts as no column.
            RefreshSelectedLop(selectedLop, selectedLcp = Nothing)
            RefreshSelectedLcp(selectedLcp)
        End Set
    End Property
    Private _value As String

    ''' <summary>
    ''' Prevents value being delete when lb selection is cleared
    ''' </summary>
    ''' <remarks></remarks>
    Private LastSelectedLeftLcp As ListColumnPlus

    Private enableSelectionChangeLeft As Boolean = False

    ''' <summary>
    ''' All Entries for the Left
    ''' </summary>
    ''' <remarks></remarks>
    Public Property EntriesLop As New List(Of ListObjectPlus)
    ''' <summary>
    ''' All Entries for the Left that are in TBFFilterLop.Text
    ''' </summary>
    ''' <remarks></remarks>
    Public Property EntriesFilteredLop As ObservableCollection(Of ListObjectPlus)
    ''' <summary>
    ''' All Entries for the Left that are selected
    ''' </summary>
    ''' <remarks></remarks>
    Public Property EntriesSelectedLop As New ObservableCollection(Of ListObjectPlus)
    ''' <summary>
    ''' All Entries for the Right
    ''' </summary>
    ''' <remarks></remarks>
    Public Property EntriesLcp As New List(Of ListColumnPlus)
    ''' <summary>
    ''' All Entries for the Right that are in TBFFilterLcp.Text
    ''' </summary>
    ''' <remarks></remarks>
    Public Property EntriesFilteredLcp As ObservableCollection(Of ListColumnPlus)
    ''' <summary>
    ''' All Entries for the Right that are Selected
    ''' </summary>
    ''' <remarks></remarks>
    Public Property EntriesSelectedLcp As New ObservableCollection(Of ListColumnPlus)

    ''' <summary>
    ''' When True, choosing a table or a column scrolls Excel to it and adds a highlight on a
    ''' background task.
    ''' </summary>
    Public Property ShowSelectedReferenceEditValueInExcel As Boolean

    ''' <summary>
    ''' Registered as a dependency property named LastSelectedLeftLop; it holds the table that was
    ''' selected before the table filter changed, so the filter handler can reselect it if it is
    ''' still listed.
    ''' </summary>
    Public Shared ReadOnly _LastSelectedLeftLop As DependencyProperty = DependencyProperty.Register("LastSelectedLeftLop", GetType(ListObjectPlus), GetType(TablePick))

    Public Property LastSelectedLeftLop As ListObjectPlus
        Get
            Return GetValue(_LastSelectedLeftLop)
        End Get
        Set(value As ListObjectPlus)
            SetValue(_LastSelectedLeftLop, value)
        End Set
    End Property

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        LBItemsLop.Items.Clear()
        LBItemsLcp.Items.Clear()
        ' Bindings in the control's markup resolve against the control itself, which is why the
        ' filtered lists raise PropertyChanged when they are replaced.
        Me.DataContext = Me
    End Sub

    Public Sub ClearSelection()
        _selectionChangeEnabled = False 'Disables SelectionChangeEvent to not fire during the Refresh
        ' The column list is emptied and the table grid deselected while the handler is switched
        ' off, so neither grid raises SelectionChanged.
        If Not IsNothing(EntriesFilteredLcp) Then EntriesFilteredLcp.Clear()
        LBItemsLop.SelectedItem = Nothing
        _selectionChangeEnabled = True
    End Sub

    Public Sub RefreshSelectedLcp(nameSelectedLcp As String)
        ' Matches by exact, case-sensitive Name, and a Nothing name matches no column; only the
        ' first match is added to the bound selection.
        Dim theSelectedLcp = EntriesLcp.Where(Function(x) x.Name.Equals(nameSelectedLcp)).ToList
        If theSelectedLcp.Count > 0 Then
            EntriesSelectedLcp.Add(theSelectedLcp.First)
            LBItemsLcp.ScrollIntoView(EntriesSelectedLcp.First)
        Else
            'If no selection match is found scroll to Top for filteredList
            If Not IsNothing(EntriesFilteredLcp) AndAlso EntriesFilteredLcp.Count > 0 Then LBItemsLcp.ScrollIntoView(EntriesFilteredLcp.First())
        End If
    End Sub

    Public Sub RefreshSelectedLop(selectedTableName As String, enableHighlight As Boolean)
        ' The old table selection is removed one item at a time before the new one is looked up,
        ' so an unmatched name leaves no table selected.
        While EntriesSelectedLop.Count > 0
            EntriesSelectedLop.RemoveAt(0)
        End While
        Dim theSelectedLop = EntriesLop.Where(Function(x) x.Name.Equals(selectedTableName)).ToList
        If theSelectedLop.Count > 0 Then
            ' The flag is changed only around the Add, so it affects just the selection handling
            ' that runs while this table is being selected, and it is set back to True right
            ' after.
            _selectionChangeHighlightExcelRangeEnabled = enableHighlight
            EntriesSelectedLop.Add(theSelectedLop.First)
            _selectionChangeHighlightExcelRangeEnabled = True
            LBItemsLop.ScrollIntoView(EntriesSelectedLop.First)
        Else
            'If no selection match is found scroll to Top for filteredList
            If Not IsNothing(EntriesFilteredLop) AndAlso EntriesFilteredLop.Count > 0 Then LBItemsLop.ScrollIntoView(EntriesFilteredLop.First())
        End If
    End Sub

    'Raise SelectionChanged Event on Change
    Private Sub LBItemsLop_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _selectionChangeEnabled Then 'Only call Event if SelectionChange is enabled
            ' When a column was remembered before filtering, the column grid is reloaded with that
            ' column name, so switching tables keeps a column of the same name selected.
            If Not IsNothing(LastSelectedLeftLcp) Then
                RefreshEntriesLcp(LastSelectedLeftLcp.Name)
                'Das Löschen löschte doch das Element -> Führte zu unerwartetem Verhalten
                If Not IsNothing(EntriesFilteredLcp) AndAlso EntriesFilteredLcp.Contains(LastSelectedLeftLcp) Then
                    ' Once the remembered column is present in the new list it is forgotten, so it
                    ' is not carried into later table changes.
                    LastSelectedLeftLcp = Nothing
                End If
            Else
                RefreshEntriesLcp()
            End If

            If ShowSelectedReferenceEditValueInExcel AndAlso _selectionChangeHighlightExcelRangeEnabled AndAlso Not IsNothing(LBItemsLop.SelectedItem) Then 'check if a ExcelRange is Selected and Value is a Range then Highlight the value by click
                Dim TableName = DirectCast(LBItemsLop.SelectedItem, ListObjectPlus).Name
                ' Scrolling and highlighting run on a thread-pool task so the grid does not wait
                ' for Excel; the name is copied to a local first so the task does not read the
                ' grid.
                Task.Run(Sub()
                             RangeFunctions.ScrollToRange(WB, TableName, False)
                             RangeHighlight.AddRangeHighlight(WB, TableName)
                         End Sub)
            End If

            ' Raised only after the column grid has been reloaded, so handlers can read both
            ' selections.
            RaiseEvent SelectionChanged(sender, e)
        End If
    End Sub

    'Raise SelectionChanged Event on Change
    Private Sub LBItemsLcp_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _selectionChangeEnabled Then 'Only call Event if SelectionChange is enabled
            If ShowSelectedReferenceEditValueInExcel AndAlso Not IsNothing(LBItemsLcp.SelectedItem) Then 'check if a ExcelRange is Selected and Value is a Range then Highlight the value by click
                ' Columns are located in Excel by their AddressName rather than their display
                ' Name.
                Dim AddressName = DirectCast(LBItemsLcp.SelectedItem, ListColumnPlus).AddressName
                Task.Run(Sub()
                             RangeFunctions.ScrollToRange(WB, AddressName, False)
                             RangeHighlight.AddRangeHighlight(WB, AddressName)
                         End Sub)
            End If
            RaiseEvent SelectionChanged(sender, e)
        End If
    End Sub

    Private Sub RefreshEntriesLcp(Optional ByVal nameSelectedLcp As String = Nothing)
        ' Both lists are emptied first, so when zero tables or several tables are selected the
        ' column grid ends up empty.
        If Not IsNothing(EntriesLcp) Then EntriesLcp.Clear()
        If Not IsNothing(EntriesFilteredLcp) Then EntriesFilteredLcp.Clear()
        If Not IsNothing(LBItemsLop.SelectedItems) AndAlso LBItemsLop.SelectedItems.Count = 1 Then
            'Fill LPC
            EntriesLcp = GetListColumnPluses(WB, DirectCast(LBItemsLop.SelectedItems(0), ListObjectPlus).Name)
            EntriesFilteredLcp = New ObservableCollection(Of ListColumnPlus)(EntriesLcp)

            'Bind own Selection with LBItemsLcp.SelectedItems
            BinderLcp = New DataGridSelectedItemsBinder(LBItemsLcp, EntriesSelectedLcp)
            BinderLcp.Bind()

            EntriesSelectedLcp.DefaultIfEmpty(New ListColumnPlus(Nothing, Nothing, Nothing))
            EntriesLcp.DefaultIfEmpty(New ListColumnPlus(Nothing, Nothing, Nothing))

            RefreshSelectedLcp(nameSelectedLcp)
            ' Sorting is reset to the first column ascending, and every column's sort arrow is
            ' cleared before the first one is marked, so the header matches the applied sort.
            LBItemsLcp.Items.SortDescriptions.Clear()
            LBItemsLcp.Items.SortDescriptions.Add(New SortDescription(LBItemsLcp.Columns.First.SortMemberPath, System.ComponentModel.ListSortDirection.Ascending))
            For Each column In LBItemsLcp.Columns
                column.SortDirection = Nothing
            Next
            LBItemsLcp.Columns.First.SortDirection = ListSortDirection.Ascending
            LBItemsLcp.Items.Refresh()

            ' The column filter box is emptied on every reload.
            TBFFilterLcp.Text = Nothing

            If EntriesSelectedLcp.Count > 0 Then LBItemsLcp.ScrollIntoView(EntriesSelectedLcp.First)

            ' EntriesFilteredLcp was replaced with a new collection, so bindings only see it after
            ' this notification.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EntriesFilteredLcp"))
        End If
    End Sub

    Public Sub RefreshData()

        ' Nothing is loaded and the flag is left untouched while no workbook is available.
        If Not IsNothing(WB) Then
            _selectionChangeEnabled = False 'Disable SelectionChanged Event to not fire incomplete results

            Dim selectedLop As String = Nothing
            Dim selectedLcp As String = Nothing

            ' Same split as the Value setter, applied to the current value so the selection
            ' survives a reload of the workbook data.
            If Not IsNothing(Value) AndAlso Value.Contains("[") Then
                selectedLop = Value.Substring(0, Value.IndexOf("["))
                selectedLcp = Value.Substring(Value.IndexOf("[") + 1, Value.IndexOf("]") - Value.IndexOf("[") - 1)
            ElseIf Not IsNothing(Value) Then
                selectedLop = Value
            End If
            '******************  Left Side   *******************

            'Fill LOP
            EntriesLop = GetListObjectPluses(WB, False)
            ' GetListObjectPluses fills the full table list, and the filtered list starts as a
            ' copy of all of it.
            EntriesFilteredLop = New ObservableCollection(Of ListObjectPlus)(EntriesLop)

            'Bind own selection with LBItemsLop.selectedItems
            BinderLop = New DataGridSelectedItemsBinder(LBItemsLop, EntriesSelectedLop)
            BinderLop.Bind()

            EntriesSelectedLop.DefaultIfEmpty(New ListObjectPlus(Nothing, Nothing, Nothing))
            EntriesLop.DefaultIfEmpty(New ListObjectPlus(Nothing, Nothing, Nothing))
            LBItemsLop.Items.SortDescriptions.Clear()
            LBItemsLop.Items.SortDescriptions.Add(New SortDescription(LBItemsLop.Columns.First.SortMemberPath, System.ComponentModel.ListSortDirection.Ascending))
            For Each column In LBItemsLop.Columns
                column.SortDirection = Nothing
            Next
            LBItemsLop.Columns.First.SortDirection = ListSortDirection.Ascending
            LBItemsLop.Items.Refresh()

            If EntriesSelectedLop.Count > 0 Then LBItemsLop.ScrollIntoView(EntriesSelectedLop.First)

            ' Selection is applied after sorting. The column grid is filled only when exactly one
            ' table matched, using the column name from the value.
            RefreshSelectedLop(selectedLop, selectedLcp = Nothing)
            If EntriesSelectedLop.Count = 1 Then
                RefreshEntriesLcp(selectedLcp)
            End If

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EntriesFilteredLop"))
            _selectionChangeEnabled = True 'Enable SelectionChanged Event
        End If
    End Sub

    Private Sub LBItemsRow_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' The clicked row is forced selected before the value is built, so a double-click on an
        ' unselected row inserts that row.
        DirectCast(sender, System.Windows.Controls.DataGridRow).IsSelected = True

        SetSelectedItemAsValue()
        ' InsertCalled carries the value just built, such as Sales[Amount].
        RaiseEvent InsertCalled(Me, New StringEventArgs(Me.Value))
    End Sub
    Private Sub LBItemsRow_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                'disable sending enter to the Popup Textbox
                'sending enter to the Textbox closes the popup. This ist not wanted when a listboxitem is clicked.
                e.Handled = True
        End Select
    End Sub

    Private Sub LBItemsRow_PreviewKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                ' Enter is acted on at key-up, after key-down was swallowed, selecting the focused
                ' row and inserting it the same way a double-click does.
                DirectCast(sender, System.Windows.Controls.DataGridRow).IsSelected = True
                e.Handled = True
                SetSelectedItemAsValue()
                RaiseEvent InsertCalled(Me, New StringEventArgs(Me.value))
        End Select
    End Sub

    Sub SetSelectedItemAsValue()
        'clear filters
        TBFFilterLop.Text = Nothing
        TBFFilterLcp.Text = Nothing
        'set Value and selected item
        If EntriesSelectedLop.Count = 0 Then
            ' Writes the backing field rather than Value, so the grids are not re-selected. A
            ' selected column gives Sales[Amount], no column gives Sales, and no selected table
            ' gives Nothing.
            _value = Nothing
        ElseIf EntriesSelectedLop.Count > 0 AndAlso EntriesSelectedLcp.Count > 0 Then
            _value = EntriesSelectedLop.FirstOrDefault.Name & "[" & EntriesSelectedLcp.FirstOrDefault.Name & "]"
        Else
            _value = EntriesSelectedLop.FirstOrDefault.Name
        End If
    End Sub

    Private Sub TBFFilterLop_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Before the list is rebuilt, the current table is remembered unless one already is, so a
        ' table hidden by an earlier filter text can come back when the text widens again.
        If IsNothing(LastSelectedLeftLop) AndAlso Not IsNothing(EntriesFilteredLop) AndAlso EntriesFilteredLop.Count > 0 Then LastSelectedLeftLop = EntriesSelectedLop.FirstOrDefault

        enableSelectionChangeLeft = False
        If IsNothing(TBFFilterLop.Text) Then
            EntriesFilteredLop = New ObservableCollection(Of ListObjectPlus)(EntriesLop.ToList)
        Else
            ' The filter is case-insensitive because both sides are upper-cased. It is a plain
            ' substring match, so ?, # and [ ] typed into the filter match themselves. For example
            ' "sa" matches "Sales" and "Visa".
            EntriesFilteredLop = New ObservableCollection(Of ListObjectPlus)(EntriesLop.Where(Function(x) x.Name.ToUpper.Contains(TBFFilterLop.Text.ToUpper)).Select(Function(x) x).ToList)
        End If
        ' Clearing the bound selection and re-adding the remembered table keeps the selection only
        ' when it survives the filter; once it is restored, the memory is dropped.
        EntriesSelectedLop.Clear()

        'If the Item is still visible keep it selected
        If EntriesFilteredLop.Where(Function(x) x.Equals(LastSelectedLeftLop)).Count > 0 Then
            EntriesSelectedLop.Add(LastSelectedLeftLop)
            LastSelectedLeftLop = Nothing
        End If

        If Not IsNothing(TBFFilterLop.Text) AndAlso TBFFilterLop.Text.Length > 0 Then
            ' A non-empty filter that matches nothing shows the error status. Exactly one match
            ' shows the OK message briefly via ShowStatusMessage(2000). More matches clear the
            ' status.
            Select Case EntriesFilteredLop.Count
                Case 0
                    TBFFilterLop.Status = TextBoxFancy.StatusItem.Err
                    TBFFilterLop.StatusMessage = TryFindResource("TablePickStatusErr")
                Case 1
                    TBFFilterLop.Status = TextBoxFancy.StatusItem.OK
                    TBFFilterLop.StatusMessage = TryFindResource("TablePickStatusOK")
                    TBFFilterLop.ShowStatusMessage(2000)

                Case Else
                    TBFFilterLop.Status = TextBoxFancy.StatusItem.None
                    TBFFilterLop.StatusMessage = Nothing
            End Select
        Else
            TBFFilterLop.Status = TextBoxFancy.StatusItem.None
            TBFFilterLop.StatusMessage = Nothing
        End If

        ' The current column is remembered too, so LBItemsLop_SelectionChanged can look for a
        ' column of the same name when filtering changes the table selection.
        If Not IsNothing(EntriesFilteredLcp) AndAlso EntriesFilteredLcp.Count > 0 Then LastSelectedLeftLcp = EntriesSelectedLcp.FirstOrDefault
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EntriesFilteredLop"))
        enableSelectionChangeLeft = True
    End Sub

    Private Sub TBFFilterLcp_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Column counterpart of the table filter: it remembers the selected column unless one is
        ' already remembered.
        If IsNothing(LastSelectedLeftLcp) AndAlso Not IsNothing(EntriesFilteredLcp) AndAlso EntriesFilteredLcp.Count > 0 Then LastSelectedLeftLcp = EntriesSelectedLcp.FirstOrDefault

        enableSelectionChangeLeft = False
        If IsNothing(TBFFilterLcp.Text) Then
            EntriesFilteredLcp = New ObservableCollection(Of ListColumnPlus)(EntriesLcp.ToList)
        Else
            ' Same case-insensitive substring filter as for tables; the columns are not reloaded,
            ' only narrowed from EntriesLcp.
            EntriesFilteredLcp = New ObservableCollection(Of ListColumnPlus)(EntriesLcp.Where(Function(x) x.Name.ToUpper.Contains(TBFFilterLcp.Text.ToUpper)).Select(Function(x) x).ToList)
        End If
        EntriesSelectedLcp.Clear()
        'If the Item is still visible keep it selected
        If EntriesFilteredLcp.Where(Function(x) x.Equals(LastSelectedLeftLcp)).Count > 0 Then
            ' Restores the remembered column only if the filter still lists it, then drops the
            ' memory.
            EntriesSelectedLcp.Add(LastSelectedLeftLcp)
            LastSelectedLeftLcp = Nothing
        End If

        If Not IsNothing(TBFFilterLcp.Text) AndAlso TBFFilterLcp.Text.Length > 0 Then
            Select Case EntriesFilteredLcp.Count
                Case 0
                    TBFFilterLcp.Status = TextBoxFancy.StatusItem.Err
                    TBFFilterLcp.StatusMessage = TryFindResource("TablePickStatusErr")
                Case 1
                    TBFFilterLcp.Status = TextBoxFancy.StatusItem.OK
                    TBFFilterLcp.StatusMessage = TryFindResource("TablePickStatusOK")
                    TBFFilterLcp.ShowStatusMessage(2000)
                Case Else
                    TBFFilterLcp.Status = TextBoxFancy.StatusItem.None
                    TBFFilterLcp.StatusMessage = Nothing
            End Select
        Else
            TBFFilterLcp.Status = TextBoxFancy.StatusItem.None
            TBFFilterLcp.StatusMessage = Nothing
        End If

        ' The filtered column list is a new instance, so bindings need this notification to show
        ' it.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EntriesFilteredLcp"))
        enableSelectionChangeLeft = True
    End Sub

    Private Sub Window_MouseDown(sender As Object, e As MouseButtonEventArgs)
        'foces focus on the targeted Cell contains ListObjectTable
        Dim FocusableOld = MasterGrid.Focusable
        MasterGrid.Focusable = True
        MasterGrid.Focus()
        MasterGrid.Focusable = FocusableOld
    End Sub

End Class
