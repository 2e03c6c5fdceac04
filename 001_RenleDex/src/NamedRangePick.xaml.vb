' A WPF user control that lists the named ranges of an Excel workbook in a data grid, lets the
' user filter them by text, and reports the chosen name. Setting WBCallBack loads the list through
' RangeFunctions.GetNamedRangesList and binds the grid's selected items to EntriesSelected, and
' setting Value selects the matching entry. Typing in the filter box rebuilds EntriesFiltered from
' Entries and tries to keep the earlier selection. Double-click or Enter on a row copies the
' selected name into Value and raises InsertCalled. A selection change can scroll to and highlight
' the range in Excel on a background task, unless the _selectionChangeEnabled flag is off during a
' programmatic change.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarveVio
Imports Microsoft.Office.Interop.Excel
Imports GARBELIO = GarveVio

Public Class NamedRangePick
    Inherits UserControlLocalizable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' While False, LBItems_SelectionChanged returns at once, so Excel is not scrolled and
    ''' SelectionChanged is not raised; RefreshData and ClearSelection turn it off around their own
    ''' selection changes.
    ''' </summary>
    Private _selectionChangeEnabled As Boolean = True
    Private Binder As DataGridSelectedItemsBinder
    Private _WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Dim _value As String
    ''' <summary>
    ''' Holds the selection that existed before filtering started, so a later filter result that
    ''' still contains it can restore it; it is cleared once restored.
    ''' </summary>
    Dim LastSelectedLeft As NamedRangePlus

    Public Event InsertCalled(ByVal sender As Object, ByVal e As StringEventArgs)
    Public Event SelectionChanged As SelectionChangedEventHandler

    Public Property WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate
        Get
            Return _WBCallBack
        End Get
        Set(ByVal value As ExcelCallBackHelper.GetWorkbookDelegate)
            _WBCallBack = value
            ' Assigning the callback reloads the list at once; if the callback yields no workbook,
            ' RefreshData returns and the current entries stay.
            RefreshData()
        End Set
    End Property
    Public ReadOnly Property WB As Workbook
        Get

            If Not IsNothing(WBCallBack) Then
                ' The callback runs on every read, so each use of WB fetches the workbook again
                ' rather than using a cached one.
                Return WBCallBack.Invoke()
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Property Value As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
            ' Setting Value does not raise PropertyChanged for Value; it only reselects the entry
            ' whose Name equals the text exactly, so "Tab_1" does not select "TAB_1".
            RefreshSelected()
        End Set
    End Property

    Public Property Entries As List(Of NamedRangePlus) = New List(Of NamedRangePlus)

    Public Property EntriesFiltered As ObservableCollection(Of NamedRangePlus)
    Public Property EntriesSelected As ObservableCollection(Of NamedRangePlus) = New ObservableCollection(Of NamedRangePlus)

    Public Property ShowSelectedReferenceEditValueInExcel As Boolean


    Public Sub New()
        InitializeComponent()
        LBItems.Items.Clear()
        Me.DataContext = Me
    End Sub
    Sub RefreshSelected()

        ' Empties the existing collection instead of replacing it, keeping the same instance that
        ' the binder from RefreshData was given.
        While EntriesSelected.Count > 0
            EntriesSelected.RemoveAt(0)
        End While

        ' If several entries share the name only the first is selected; if none match, the grid
        ' only scrolls to the first filtered entry.
        Dim L As List(Of NamedRangePlus) = Entries.Where(Function(x) x.Name.Equals(Value)).ToList()
        If (L.Count > 0) Then
            EntriesSelected.Add(L.First())
            LBItems.ScrollIntoView(EntriesSelected.First())

        Else
            If Not IsNothing(EntriesFiltered) AndAlso EntriesFiltered.Count > 0 Then LBItems.ScrollIntoView(EntriesFiltered.First())
        End If

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EntriesFiltered"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EntriesFiltered"))
    End Sub

    Sub RefreshData()
        If IsNothing(WB) Then Return
        Me._selectionChangeEnabled = False

        ' EntriesFiltered is then rebuilt as a plain copy of the new list, so filter text already
        ' in the box is not reapplied until it changes.
        Entries = RangeFunctions.GetNamedRangesList(WB, False)

        EntriesFiltered = New ObservableCollection(Of NamedRangePlus)(Entries)
        Binder = New DataGridSelectedItemsBinder(LBItems, EntriesSelected)
        Binder.Bind()
        EntriesSelected.DefaultIfEmpty(New NamedRangePlus(Nothing, Nothing))
        Entries.DefaultIfEmpty(New NamedRangePlus(Nothing, Nothing))

        RefreshSelected()
        LBItems.Items.SortDescriptions.Clear()
        ' Sorts ascending by the first column's SortMemberPath and shows the sort arrow only on
        ' that column; LBItems needs at least one column, since First() throws on an empty
        ' sequence.
        LBItems.Items.SortDescriptions.Add(New SortDescription(LBItems.Columns.First().SortMemberPath, System.ComponentModel.ListSortDirection.Ascending))
        For Each col As DataGridColumn In LBItems.Columns
            col.SortDirection = Nothing
        Next
        LBItems.Columns.First().SortDirection = ListSortDirection.Ascending
        LBItems.Items.Refresh()
        If EntriesSelected.Count > 0 Then LBItems.ScrollIntoView(EntriesSelected.First())
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EntriesFiltered"))
        Me._selectionChangeEnabled = True
    End Sub

    Private Sub LBItemsRow_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' The row is selected before reading the selection so the clicked row is the one whose
        ' name is reported.
        DirectCast(sender, DataGridRow).IsSelected = True
        SetSelectedItemAsValue()
        RaiseEvent InsertCalled(Me, New StringEventArgs(Value))
    End Sub

    Private Sub LBItemsRow_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                ' Enter is swallowed on key down so the grid does not move to the next row; the
                ' insert is done on key up instead.
                e.Handled = True
        End Select
    End Sub

    Private Sub LBItemsRow_PreviewKeyUp(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                DirectCast(sender, DataGridRow).IsSelected = True
                e.Handled = True
                SetSelectedItemAsValue()
                RaiseEvent InsertCalled(Me, New StringEventArgs(Value))
        End Select
    End Sub

    ''' <summary>
    ''' Reads the name from EntriesSelected and writes _value directly, bypassing the Value setter,
    ''' so RefreshSelected does not run and the grid selection is left as it is.
    ''' </summary>
    Sub SetSelectedItemAsValue()
        If EntriesSelected.Count = 0 Then
            _value = Nothing
            Return
        End If
        _value = EntriesSelected.FirstOrDefault().Name
    End Sub

    Private Sub TBFFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        If IsNothing(LastSelectedLeft) Then
            If Not IsNothing(EntriesSelected) AndAlso EntriesSelected.Count > 0 Then LastSelectedLeft = EntriesSelected.FirstOrDefault()
        End If
        If IsNothing(TBFFilter.Text) Then
            EntriesFiltered = New ObservableCollection(Of NamedRangePlus)(Entries.ToList)
        Else
            ' This is a case-insensitive substring match, so "ab" matches "TAB_1". Characters
            ' such as ? # [ are matched as they are.
            EntriesFiltered = New ObservableCollection(Of NamedRangePlus)(Entries.Where(Function(x) x.Name.ToUpper().Contains(TBFFilter.Text.ToUpper())).Select(Function(x) x).ToList())
        End If
        EntriesSelected.Clear()
        ' The remembered selection is restored only if it survived the filter; otherwise the
        ' selection stays empty and LastSelectedLeft is kept for a later filter.
        If EntriesFiltered.Where(Function(x) x.Equals(LastSelectedLeft)).Count > 0 Then
            EntriesSelected.Add(LastSelectedLeft)
            LastSelectedLeft = Nothing
        End If

        If Not IsNothing(TBFFilter.Text) AndAlso TBFFilter.Text.Length > 0 Then
            ' With filter text present, zero matches shows an error status, exactly one shows an
            ' OK message via ShowStatusMessage(2000), and two or more clear the status.
            Select Case EntriesFiltered.Count
                Case 0
                    TBFFilter.Status = RenleDex.TextBoxFancy.StatusItem.Err
                    TBFFilter.StatusMessage = CStr(TryFindResource("NamedRangePickStatusErr"))
                Case 1
                    TBFFilter.Status = RenleDex.TextBoxFancy.StatusItem.OK
                    TBFFilter.StatusMessage = CStr(TryFindResource("NamedRangePickStatusOK"))
                    TBFFilter.ShowStatusMessage(2000)
                Case Else
                    TBFFilter.Status = RenleDex.TextBoxFancy.StatusItem.None
                    TBFFilter.StatusMessage = Nothing
            End Select
        Else
            TBFFilter.Status = RenleDex.TextBoxFancy.StatusItem.None
            TBFFilter.StatusMessage = Nothing
        End If
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EntriesFiltered"))
    End Sub

    Private Sub Window_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Makes MasterGrid focusable just long enough to take keyboard focus on a click, then
        ' restores its earlier setting.
        Dim focusable As Boolean = MasterGrid.Focusable
        MasterGrid.Focusable = True
        MasterGrid.Focus()
        MasterGrid.Focusable = focusable
    End Sub

    Private Sub LBItems_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LBItems.SelectionChanged
        If Not _selectionChangeEnabled Then Return
        Dim rangeToChangeTo As String
        If ShowSelectedReferenceEditValueInExcel AndAlso Not IsNothing(LBItems.SelectedItem) Then
            rangeToChangeTo = DirectCast(LBItems.SelectedItem, GARBELIO.NamedRangePlus).Name
            ' The name is read from the grid before Task.Run, while WB is fetched through the
            ' callback on the worker thread.
            Task.Run(Sub()
                         RangeFunctions.ScrollToRange(WB, rangeToChangeTo, False)
                         RangeHighlight.AddRangeHighlight(WB, rangeToChangeTo)
                     End Sub)
        End If

        ' Forwarded with the grid as sender whether or not Excel was scrolled.
        RaiseEvent SelectionChanged(sender, e)
    End Sub

    Sub ClearSelection()
        ' Clearing with the flag off keeps Excel from scrolling and SelectionChanged from being
        ' raised for this change.
        Me._selectionChangeEnabled = False
        LBItems.SelectedItem = Nothing
        Me._selectionChangeEnabled = True

    End Sub
End Class
