Imports System.Collections.Specialized
Imports System.Runtime.CompilerServices

''' <summary>
''' Keeps a DataGrid's selected rows and a list in step both ways. Binding again on the same grid
''' unbinds the binder bound there before.
''' </summary>
Public Class DataGridSelectedItemsBinder

    Private Shared ReadOnly m_bound As New ConditionalWeakTable(Of DataGrid, DataGridSelectedItemsBinder)
    Private ReadOnly m_grid As DataGrid
    Private ReadOnly m_items As IList
    Private m_syncing As Boolean

    Public Sub New(grid As DataGrid, items As IList)
        m_grid = grid
        m_items = items
    End Sub

    Public Sub Bind()
        Dim previous As DataGridSelectedItemsBinder = Nothing
        If m_bound.TryGetValue(m_grid, previous) Then previous.Unbind()
        m_bound.Add(m_grid, Me)
        AddHandler m_grid.SelectionChanged, AddressOf Grid_SelectionChanged
        AddHandler CType(m_grid.Items, INotifyCollectionChanged).CollectionChanged, AddressOf GridItems_CollectionChanged
        If TypeOf m_items Is INotifyCollectionChanged Then AddHandler CType(m_items, INotifyCollectionChanged).CollectionChanged, AddressOf Items_CollectionChanged
        SyncToGrid()
    End Sub

    Public Sub Unbind()
        RemoveHandler m_grid.SelectionChanged, AddressOf Grid_SelectionChanged
        RemoveHandler CType(m_grid.Items, INotifyCollectionChanged).CollectionChanged, AddressOf GridItems_CollectionChanged
        If TypeOf m_items Is INotifyCollectionChanged Then RemoveHandler CType(m_items, INotifyCollectionChanged).CollectionChanged, AddressOf Items_CollectionChanged
        m_bound.Remove(m_grid)
    End Sub

    ''' <summary>
    ''' Selects in the grid the listed items it holds. A single-selection grid takes the first.
    ''' </summary>
    Private Sub SyncToGrid()
        m_syncing = True
        Try
            Dim present As List(Of Object) = m_items.Cast(Of Object).Where(Function(i) m_grid.Items.Contains(i)).ToList()
            If m_grid.SelectionMode = DataGridSelectionMode.Single Then
                m_grid.SelectedItem = present.FirstOrDefault()
            Else
                m_grid.SelectedItems.Clear()
                For Each i In present
                    m_grid.SelectedItems.Add(i)
                Next
            End If
        Finally
            m_syncing = False
        End Try
    End Sub

    Private Sub Grid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If m_syncing OrElse e.OriginalSource IsNot m_grid Then Return
        m_syncing = True
        Try
            ' A row that left the selection because the grid's items were replaced stays listed;
            ' it is selected again once the grid holds it.
            For Each i In e.RemovedItems
                If m_grid.Items.Contains(i) Then m_items.Remove(i)
            Next
            For Each i In e.AddedItems
                If Not m_items.Contains(i) Then m_items.Add(i)
            Next
        Finally
            m_syncing = False
        End Try
    End Sub

    Private Sub Items_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If Not m_syncing Then SyncToGrid()
    End Sub

    Private Sub GridItems_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Reset AndAlso Not m_syncing Then SyncToGrid()
    End Sub
End Class
