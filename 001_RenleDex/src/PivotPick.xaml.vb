' A WPF picker for choosing a pivot table in an Excel workbook and then one of its fields. The
' left grid lists the workbook's pivot tables and the right grid lists the fields of the single
' selected pivot; each grid has a filter box. A choice is encoded as "Sheet!Pivot<<Field>>" in
' Value, and that string is both parsed to restore a selection and built again by
' SetSelectedItemAsValue. Assigning WBCallBack loads the pivots through RefreshData, which mutes
' the left grid's selection handler while it rebuilds; picking a pivot then reloads the fields.
' Double-click or Enter on a row raises InsertCalled carrying the current Value.
Imports GarveVio
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Office.Interop.Excel

Partial Public Class PivotPick
    Inherits UserControlLocalizable
    Implements INotifyPropertyChanged

#Region "Events"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Carries the encoded Value at the moment a row was double-clicked or Enter was released on
    ''' it.
    ''' </summary>
    Public Event InsertCalled(sender As Object, e As StringEventArgs)
    ''' <summary>
    ''' Re-raised from the pivot grid only, and only while _selectionChangeEnabled is True.
    ''' </summary>
    Public Event SelectionChanged As SelectionChangedEventHandler
    ''' <summary>
    ''' Set to False by RefreshData and ClearSelection, so that their own changes to the pivot grid
    ''' do not reload the fields or raise SelectionChanged.
    ''' </summary>
    Private _selectionChangeEnabled As Boolean = True
    Private Binder As DataGridSelectedItemsBinder
#End Region

#Region "Properties"

    Private _WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate

    ''' <summary>
    ''' Assigning the callback loads the pivot list at once. If Value was set beforehand, its pivot
    ''' and field are preselected during that load. If Value is set afterwards, its setter selects
    ''' against the lists already loaded.
    ''' </summary>
    Public Property WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate
        Set(value As ExcelCallBackHelper.GetWorkbookDelegate)
            _WBCallBack = value
            RefreshData()
        End Set
        Get
            Return _WBCallBack
        End Get
    End Property
    ''' <summary>
    ''' Invokes the callback on every read, so each refresh asks for the workbook again. It yields
    ''' Nothing when no callback is assigned, and RefreshData then does nothing.
    ''' </summary>
    Public ReadOnly Property WB As Workbook
        Get
            Dim result As Workbook
            If Not IsNothing(WBCallBack) Then
                result = WBCallBack.Invoke
            Else
                result = Nothing
            End If
            Return result
        End Get
    End Property

    Private _value As String
    Public Property Value As String
        Set(value As String)
            _value = value
            Dim selectedWorksheet As String = Nothing
            Dim selectedPivotName As String = Nothing
            Dim selectedPivotField As String = Nothing
            ' Worked example "Data!PT1<<Region>>": "!" is at 4, giving sheet "Data". "<<" is at 8,
            ' so the pivot is 8-4-1=3 chars from 5, "PT1". ">>" is at 16, so the field is 16-8-2=6
            ' chars from 10, "Region". Without "<<", the whole text is taken as the pivot name and
            ' the sheet stays Nothing.
            If Not IsNothing(value) AndAlso value.Contains(DelimLeft) Then
                selectedWorksheet = value.Substring(0, value.IndexOf(DelimSheet))
                selectedPivotName = value.Substring(selectedWorksheet.Length + 1, value.IndexOf(DelimLeft) - selectedWorksheet.Length - 1)
                selectedPivotField = value.Substring(value.IndexOf(DelimLeft) + DelimLeft.Length, value.IndexOf(DelimRight) - value.IndexOf(DelimLeft) - DelimLeft.Length)
            ElseIf Not IsNothing(value) Then
                selectedPivotName = value
            End If
            ' The third argument is True when no field part was parsed; in VB, a string equals
            ' Nothing when it is null or empty.
            RefreshSelectedPtp(selectedWorksheet, selectedPivotName, selectedPivotField = Nothing)
            RefreshSelectedPfp(selectedPivotField)
        End Set
        Get
            Return _value
        End Get
    End Property

    ''' <summary>
    ''' A dependency property, so the remembered field can take part in bindings. It holds the field
    ''' selected before the pivot filter changed, and LBItemsPtp_SelectionChanged uses its name to
    ''' reselect a same-named field in the newly chosen pivot.
    ''' </summary>
    Public Shared ReadOnly _LastSelectedLeftPfp As DependencyProperty = DependencyProperty.Register("LastSelectedLeftPfp", GetType(PivotFieldPlus), GetType(PivotPick))
    Private LastSelectedLeftPtp As PivotTablePlus
    Private enableSelectionChangeLeft As Boolean = False
    Public Property LastSelectedLeftPfp As PivotFieldPlus
        Get
            Return GetValue(_LastSelectedLeftPfp)
        End Get
        Set(value As PivotFieldPlus)
            SetValue(_LastSelectedLeftPfp, value)
        End Set
    End Property

    'Left side collection
    Public Property EntriesPtp As New List(Of PivotTablePlus)
    Public Property EntriesFilteredPtp As ObservableCollection(Of PivotTablePlus)
    Public Property EntriesSelectedPtp As New ObservableCollection(Of PivotTablePlus)

    'Right side collection
    Public Property EntriesPfp As New List(Of PivotFieldPlus)
    Public Property EntriesFilteredPfp As ObservableCollection(Of PivotFieldPlus)
    Public Property EntriesSelectedPfp As New ObservableCollection(Of PivotFieldPlus)

    Friend Property DelimLeft As String = "<<"
    Friend Property DelimRight As String = ">>"
    Friend Property DelimSheet As String = "!"
    Public Property ShowSelectedReferenceEditValueInExcel As Boolean
#End Region


#Region "New"

    ''' <summary>
    ''' Markup items are removed and DataContext is set to the control itself, so the XAML bindings
    ''' resolve against the Entries collections declared here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        LBItemsPtp.Items.Clear()
        LBItemsPfp.Items.Clear()

        DataContext = Me
    End Sub
#End Region


#Region "Methods"

    ''' <summary>
    ''' Adds the first field whose Name equals the given name. With no match (including a Nothing
    ''' name), it only scrolls the filtered list back to its first entry.
    ''' </summary>
    Public Sub RefreshSelectedPfp(nameSelectedPfp As String)
        Dim selected As List(Of PivotFieldPlus) = EntriesPfp.Where(Function(x) x.Name.Equals(nameSelectedPfp)).ToList
        If selected.Count > 0 Then
            EntriesSelectedPfp.Add(selected.First)
            LBItemsPfp.ScrollIntoView(EntriesSelectedPfp.First)
        ElseIf Not IsNothing(EntriesFilteredPfp) AndAlso EntriesFilteredPfp.Count > 0 Then
            LBItemsPfp.ScrollIntoView(EntriesFilteredPfp.First())
        End If
    End Sub
    ''' <summary>
    ''' Both the pivot name and the worksheet name must be equal for an entry to be selected; only
    ''' the first match is used.
    ''' </summary>
    Public Sub RefreshSelectedPtp(ByVal selectedWorksheet As String, ByVal selectedPivotName As String, ByVal enableHighlight As Boolean)
        'clear selectedentries
        While EntriesSelectedPtp.Count > 0
            ' Removing one at a time raises a Remove notification per item instead of the single
            ' Reset that Clear would raise.
            EntriesSelectedPtp.RemoveAt(0)
        End While

        Dim selected As List(Of PivotTablePlus) = EntriesPtp.Where(Function(x) x.Name.Equals(selectedPivotName) AndAlso x.WorksheetName.Equals(selectedWorksheet)).ToList
        If selected.Count > 0 Then
            EntriesSelectedPtp.Add(selected.First)
            LBItemsPtp.ScrollIntoView(EntriesSelectedPtp.First)
        ElseIf Not IsNothing(EntriesFilteredPtp) AndAlso EntriesFilteredPtp.Count > 0 Then
            LBItemsPtp.ScrollIntoView(EntriesFilteredPtp.First())
        End If
    End Sub


    Private Sub LBItemsPtp_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If _selectionChangeEnabled Then
            ' A field remembered from before the filter change is looked up by name in the new
            ' pivot's fields. The memory is dropped only once the refreshed filtered list contains
            ' that object.
            If Not IsNothing(LastSelectedLeftPfp) Then
                RefreshEntriesPfp(LastSelectedLeftPfp.Name)
                If Not IsNothing(EntriesFilteredPfp) AndAlso EntriesFilteredPfp.Contains(LastSelectedLeftPfp) Then
                    LastSelectedLeftPfp = Nothing
                End If
            Else
                RefreshEntriesPfp()
            End If
            RaiseEvent SelectionChanged(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing beyond emptying the field lists unless exactly one pivot is selected. It then
    ''' reloads the fields for that pivot's worksheet and name, rebinds the selection, reselects the
    ''' given field and sorts ascending.
    ''' </summary>
    Private Sub RefreshEntriesPfp(Optional nameSelectedPfp As String = Nothing)
        If Not IsNothing(EntriesPfp) Then
            EntriesPfp.Clear()
        End If

        If Not IsNothing(EntriesFilteredPfp) Then
            EntriesFilteredPfp.Clear()
        End If

        If Not IsNothing(LBItemsPtp.SelectedItems) AndAlso LBItemsPtp.SelectedItems.Count = 1 Then
            'get the entries
            EntriesPfp = PivotTableFunctions.GetPivotFieldPluses(WB, CType(LBItemsPtp.SelectedItems(0), PivotTablePlus).WorksheetName, CType(LBItemsPtp.SelectedItems(0), PivotTablePlus).Name)
            ' The filtered list is a new collection instance each time. The auto-property raises
            ' no change notice, so the PropertyChanged raised at the end of this method is what
            ' lets bindings pick it up.
            EntriesFilteredPfp = New ObservableCollection(Of PivotFieldPlus)(EntriesPfp)

            'bind the LBoxSelected and the lbSelected to get 2 way binding when an item in lbSelected is selected
            Binder = New DataGridSelectedItemsBinder(LBItemsPfp, EntriesSelectedPfp)
            Binder.Bind()

            'header stuff
            EntriesSelectedPfp.DefaultIfEmpty(New PivotFieldPlus(Nothing, PivotFieldPlus.FieldTypeEnum.NotSet))
            EntriesPfp.DefaultIfEmpty(New PivotFieldPlus(Nothing, PivotFieldPlus.FieldTypeEnum.NotSet))

            RefreshSelectedPfp(nameSelectedPfp)

            LBItemsPfp.Items.SortDescriptions.Clear()
            ' The grid's first column supplies the sort key; the column arrows are reset so that
            ' only that column shows ascending.
            LBItemsPfp.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription(LBItemsPfp.Columns.First.SortMemberPath, System.ComponentModel.ListSortDirection.Ascending))
            For Each Col In LBItemsPfp.Columns
                Col.SortDirection = Nothing
            Next
            LBItemsPfp.Columns.First.SortDirection = ComponentModel.ListSortDirection.Ascending
            LBItemsPfp.Items.Refresh()

            ' Clearing the field filter text runs TBFFilterPfp_TextChanged, which rebuilds
            ' EntriesFilteredPfp from the freshly loaded EntriesPfp.
            TBFFilterPfp.Text = Nothing

            If EntriesSelectedPfp.Count > 0 Then
                LBItemsPfp.ScrollIntoView(EntriesSelectedPfp.First)
            End If
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("EntriesFilteredPfp"))
        End If
    End Sub

    Public Sub RefreshData()
        If Not IsNothing(WB) Then
            _selectionChangeEnabled = False
            Dim selectedWorksheet As String = Nothing
            Dim selectedPivotName As String = Nothing
            Dim selectedPivotField As String = Nothing
            ' The same parsing as the Value setter, applied to the stored value so that a reload
            ' restores the earlier choice.
            If Not IsNothing(Value) AndAlso Value.Contains(DelimLeft) Then
                selectedWorksheet = Value.Substring(0, Value.IndexOf(DelimSheet))
                selectedPivotName = Value.Substring(selectedWorksheet.Length + 1, Value.IndexOf(DelimLeft) - selectedWorksheet.Length - 1)
                selectedPivotField = Value.Substring(Value.IndexOf(DelimLeft) + DelimLeft.Length, Value.IndexOf(DelimRight) - Value.IndexOf(DelimLeft) - DelimLeft.Length)
            ElseIf Not IsNothing(Value) Then
                selectedPivotName = Value
            End If

            'get the entries
            EntriesPtp = PivotTableFunctions.GetPivotTablePluses(WB)
            EntriesFilteredPtp = New ObservableCollection(Of PivotTablePlus)(EntriesPtp)

            'bind the LBoxSelected and the lbSelected to get 2 way binding when an item in lbSelected is selected
            Binder = New DataGridSelectedItemsBinder(LBItemsPtp, EntriesSelectedPtp)
            Binder.Bind()

            'header stuff
            EntriesSelectedPtp.DefaultIfEmpty(New PivotTablePlus(Nothing, Nothing))
            EntriesPtp.DefaultIfEmpty(New PivotTablePlus(Nothing, Nothing))

            LBItemsPtp.Items.SortDescriptions.Clear()
            LBItemsPtp.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription(LBItemsPtp.Columns.First.SortMemberPath, System.ComponentModel.ListSortDirection.Ascending))
            For Each Col In LBItemsPtp.Columns
                Col.SortDirection = Nothing
            Next
            LBItemsPtp.Columns.First.SortDirection = ComponentModel.ListSortDirection.Ascending
            LBItemsPtp.Items.Refresh()

            If EntriesSelectedPtp.Count > 0 Then
                LBItemsPtp.ScrollIntoView(EntriesSelectedPtp.First)
            End If

            ' Fields are loaded only when this restored exactly one pivot; otherwise the field
            ' side stays as it was.
            RefreshSelectedPtp(selectedWorksheet, selectedPivotName, selectedPivotField = Nothing)
            If EntriesSelectedPtp.Count = 1 Then
                RefreshEntriesPfp(selectedPivotField)
            End If


            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("EntriesFilteredPtp"))
            _selectionChangeEnabled = True

        End If
    End Sub
#End Region

#Region "Handles"

    ''' <summary>
    ''' The clicked row is selected first, so the encoded value reflects that row before
    ''' InsertCalled is raised.
    ''' </summary>
    Private Sub LBItemsRow_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim row As DataGridRow = sender
        row.IsSelected = True
        SetSelectedItemAsValue()
        RaiseEvent InsertCalled(Me, New StringEventArgs(Value))
    End Sub

    Private Sub LBItemsRow_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                ' Handling Enter on key-down stops the DataGrid from moving to the next row, so
                ' the key-up handler below still sees the row the user pressed Enter on.
                e.Handled = True
        End Select
    End Sub

    Private Sub LBItemsRow_PreviewKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                Dim row As DataGridRow = sender
                row.IsSelected = True
                e.Handled = True
                SetSelectedItemAsValue()
                RaiseEvent InsertCalled(Me, New StringEventArgs(Value))
        End Select
    End Sub

    ''' <summary>
    ''' Writes _value directly, so the Value setter's re-selection does not run. With a pivot but no
    ''' field selected, _value keeps its previous content; with no pivot selected, it becomes
    ''' Nothing.
    ''' </summary>
    Public Sub SetSelectedItemAsValue()
        TBFFilterPtp.Text = Nothing
        TBFFilterPfp.Text = Nothing

        If EntriesSelectedPtp.Count = 0 Then
            _value = Nothing
        ElseIf EntriesSelectedPtp.Count > 0 AndAlso EntriesSelectedPfp.Count > 0 Then
            _value = EntriesSelectedPtp.FirstOrDefault.WorksheetName & DelimSheet &
                EntriesSelectedPtp.FirstOrDefault.Name & DelimLeft &
            EntriesSelectedPfp.FirstOrDefault.Name & DelimRight
        End If
    End Sub

    Private Sub TBFFilterPtp_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' The current pivot is remembered once before filtering. Until it is visible again it
        ' stays remembered across keystrokes, so it is reselected when a later filter text shows
        ' it again.
        If LastSelectedLeftPtp Is Nothing AndAlso Not IsNothing(EntriesFilteredPtp) AndAlso EntriesFilteredPtp.Count > 0 Then
            'save selected Entry
            LastSelectedLeftPtp = EntriesSelectedPtp.FirstOrDefault
        End If
        enableSelectionChangeLeft = False
        If IsNothing(TBFFilterPtp.Text) Then
            EntriesFilteredPtp = New ObservableCollection(Of PivotTablePlus)(EntriesPtp.ToList)
        Else
            ' This is a case-insensitive substring match: "sa" matches "Sales2". Characters such
            ' as *, ?, # and [ typed into the box are matched as they are. Empty text matches
            ' every entry.
            EntriesFilteredPtp = New ObservableCollection(Of PivotTablePlus)(EntriesPtp.Where(
                                                         Function(x) x.Name.ToUpper.Contains(TBFFilterPtp.Text.ToUpper)).Select(Function(x) x).ToList)
        End If

        'selection handling
        EntriesSelectedPtp.Clear()
        ' Restoring the selection after the filtered list is replaced keeps the user's choice
        ' whenever it survives the filter.
        If EntriesFilteredPtp.Where(Function(x) x.Equals(LastSelectedLeftPtp)).Count > 0 Then
            EntriesSelectedPtp.Add(LastSelectedLeftPtp)
            LastSelectedLeftPtp = Nothing
        End If

        If Not IsNothing(TBFFilterPtp.Text) AndAlso TBFFilterPtp.Text.Length > 0 Then
            ' With exactly one match the box shows OK and calls ShowStatusMessage(2000); with no
            ' match it shows the error resource.
            Select Case EntriesFilteredPtp.Count
                Case 0
                    TBFFilterPtp.Status = TextBoxFancy.StatusItem.Err
                    TBFFilterPtp.StatusMessage = TryFindResource("PivotPickStatusErr")
                Case 1
                    TBFFilterPtp.Status = TextBoxFancy.StatusItem.OK
                    TBFFilterPtp.StatusMessage = TryFindResource("PivotPickStatusOK")
                    TBFFilterPtp.ShowStatusMessage(2000)
                Case Else
                    TBFFilterPtp.Status = TextBoxFancy.StatusItem.None
                    TBFFilterPtp.StatusMessage = Nothing
            End Select
        Else
            TBFFilterPtp.Status = TextBoxFancy.StatusItem.None
            TBFFilterPtp.StatusMessage = Nothing
        End If


        ' Saves the current field choice so that, when the pivot selection changes, a field with
        ' the same name can be reselected in the newly chosen pivot.
        If Not IsNothing(EntriesFilteredPfp) AndAlso EntriesFilteredPfp.Count > 0 Then
            LastSelectedLeftPfp = EntriesSelectedPfp.FirstOrDefault
        End If
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("EntriesFilteredPtp"))
        enableSelectionChangeLeft = True

    End Sub

    Private Sub TBFFilterPfp_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Mirrors the pivot filter handler for the field list: remember the selection, rebuild the
        ' filter, restore the selection if it is still present, then set the status.
        If LastSelectedLeftPfp Is Nothing AndAlso Not IsNothing(EntriesFilteredPfp) AndAlso EntriesFilteredPfp.Count > 0 Then
            'save selected Entry
            LastSelectedLeftPfp = EntriesSelectedPfp.FirstOrDefault
        End If
        enableSelectionChangeLeft = False
        If IsNothing(TBFFilterPfp.Text) Then
            EntriesFilteredPfp = New ObservableCollection(Of PivotFieldPlus)(EntriesPfp.ToList)
        Else
            EntriesFilteredPfp = New ObservableCollection(Of PivotFieldPlus)(EntriesPfp.Where(
                                                         Function(x) x.Name.ToUpper.Contains(TBFFilterPfp.Text.ToUpper)).Select(Function(x) x).ToList)
        End If

        'selection handling
        EntriesSelectedPfp.Clear()
        If EntriesFilteredPfp.Where(Function(x) x.Equals(LastSelectedLeftPfp)).Count > 0 Then
            EntriesSelectedPfp.Add(LastSelectedLeftPfp)
            LastSelectedLeftPfp = Nothing
        End If


        If Not IsNothing(TBFFilterPfp.Text) AndAlso TBFFilterPfp.Text.Length > 0 Then
            Select Case EntriesFilteredPfp.Count
                Case 0
                    TBFFilterPfp.Status = TextBoxFancy.StatusItem.Err
                    TBFFilterPfp.StatusMessage = TryFindResource("PivotPickStatusErr")
                Case 1
                    TBFFilterPfp.Status = TextBoxFancy.StatusItem.OK
                    TBFFilterPfp.StatusMessage = TryFindResource("PivotPickStatusOK")
                    TBFFilterPfp.ShowStatusMessage(2000)
                Case Else
                    TBFFilterPfp.Status = TextBoxFancy.StatusItem.None
                    TBFFilterPfp.StatusMessage = Nothing
            End Select
        Else
            TBFFilterPfp.Status = TextBoxFancy.StatusItem.None
            TBFFilterPfp.StatusMessage = Nothing
        End If
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("EntriesFilteredPfp"))
        enableSelectionChangeLeft = True
    End Sub

    ''' <summary>
    ''' MasterGrid is made focusable only long enough to take focus, pulling focus away from the
    ''' filter boxes and grids; its original Focusable flag is then restored.
    ''' </summary>
    Private Sub Window_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim focusable As Boolean = MasterGrid.Focusable
        MasterGrid.Focusable = True
        MasterGrid.Focus()
        MasterGrid.Focusable = focusable
    End Sub
#End Region

    ''' <summary>
    ''' The handler is muted while the pivot selection is cleared, so the field list is only
    ''' emptied, without a reload and without SelectionChanged being raised.
    ''' </summary>
    Public Sub ClearSelection()
        _selectionChangeEnabled = False
        If Not IsNothing(EntriesFilteredPfp) Then EntriesFilteredPfp.Clear()
        LBItemsPtp.SelectedItem = Nothing
        _selectionChangeEnabled = True

    End Sub


End Class
