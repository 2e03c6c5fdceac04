' A WPF window that lists the linked shapes of a PowerPoint presentation and acts on the rows
' selected in its grid: repoint the source file, toggle automatic update, update now, or break the
' link. RefreshLinks walks every slide and shape, fills Links with LinkListEntry rows and empties
' SelectedLinks. Each action handler finds each selected entry's shape again by slide ID and shape
' ID, changes it through LinkFormat, then calls RefreshLinks so the grid shows the new state. The
' window is its own DataContext and raises PropertyChanged because the collections are replaced
' rather than edited in place.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports RenleDex

Public Class LinkList
	Inherits WindowLocalizable
	Implements INotifyPropertyChanged

	Private pres As Microsoft.Office.Interop.PowerPoint.Presentation
	Private _links As ObservableCollection(Of LinkListEntry)
	Private _selectedLinks As ObservableCollection(Of LinkListEntry)
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Public Property Links As ObservableCollection(Of LinkListEntry)
		Get
			Return _links
		End Get
		Set(value As ObservableCollection(Of LinkListEntry))
			_links = value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Links)))
		End Set
	End Property

	Public Property SelectedLinks As ObservableCollection(Of LinkListEntry)
		Get
			Return _selectedLinks
		End Get
		Set(value As ObservableCollection(Of LinkListEntry))
			_selectedLinks = value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedLinks)))
		End Set
	End Property

	Public Sub New(locale As String, pres As Microsoft.Office.Interop.PowerPoint.Presentation)
		MyBase.New(locale)

		' This call is required by the designer.
		InitializeComponent()

		' pres must be set before RefreshLinks, which enumerates its slides.
		Me.pres = pres

		' Add any initialization after the InitializeComponent() call.
		RefreshLinks()

		DataContext = Me

	End Sub

	Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
	End Sub

	Private Sub RefreshLinks()
		Links = New ObservableCollection(Of LinkListEntry)
		SelectedLinks = New ObservableCollection(Of LinkListEntry)
		For Each slide As Microsoft.Office.Interop.PowerPoint.Slide In pres.Slides
			For Each shape As Microsoft.Office.Interop.PowerPoint.Shape In slide.Shapes
				' Shapes carrying this fixed tag value are left out of the list.
				If shape.Tags("thinkcellShapeDoNotDelete") = "thinkcellActiveDocDoNotDelete" Then Continue For
				Dim src As String = Nothing
				' Reading LinkFormat fails on shapes that are not linked, so both exceptions are
				' swallowed and src stays Nothing, which the next check uses to skip the shape.
				Try
					src = shape.LinkFormat.SourceFullName
				Catch ex As COMException
				Catch ex As Exception
				End Try
				If IsNothing(src) Then Continue For
				' A relative source is resolved against the presentation's folder, e.g.
				' "data\x.xlsx" with pres.Path "C:\Decks" becomes "C:\Decks\data\x.xlsx".
				If Not Path.IsPathRooted(src) Then
					src = Path.Combine(pres.Path, src)
				End If
				' The slide ID and shape Id stored here are what the action handlers use to find
				' this shape again.
				Links.Add(New LinkListEntry(slide.SlideNumber, slide.SlideID, shape.Id, src, shape.LinkFormat.AutoUpdate = Microsoft.Office.Interop.PowerPoint.PpUpdateOption.ppUpdateOptionAutomatic))
			Next
		Next
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Links)))
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedLinks)))
	End Sub

	Private Sub UpdatePath_Click(sender As Object, e As RoutedEventArgs)

		If SelectedLinks.Count = 0 Then
			MsgBox(CStr(TryFindResource("LinkListMsgNothingSelected")))
			Exit Sub
		End If

		' This local named Path hides System.IO.Path inside this method.
		Dim Path As String = Nothing
		Dim fd As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog() With {
						.Filter = "(*.*)|*.*",
						.Title = TryFindResource("LinkListDialogTitle")
						}
		' If the dialog is cancelled, Path stays Nothing, no link changes, and the list is still
		' rebuilt.
		If fd.ShowDialog().GetValueOrDefault() Then
			Path = fd.FileName
		End If

		If Not IsNothing(Path) Then
			' Every selected link is pointed at the same chosen file.
			For Each link In SelectedLinks
				' Each link has its own Try, so one failure shows its message and the remaining
				' links are still processed.
				Try
					For Each shape As Microsoft.Office.Interop.PowerPoint.Shape In pres.Slides.FindBySlideID(link.SlideId).Shapes
						If shape.Id = link.ShapeId Then
							shape.LinkFormat.SourceFullName = Path
						End If
					Next
				Catch ex As Exception
					MsgBox(ex.Message)
				End Try
			Next
		End If

		RefreshLinks()

	End Sub

	Private Sub ChangeAutomaticUpdate_Click(sender As Object, e As RoutedEventArgs)

		If SelectedLinks.Count = 0 Then
			MsgBox(CStr(TryFindResource("LinkListMsgNothingSelected")))
			Exit Sub
		End If

		For Each link In SelectedLinks
			Try
				' Each shape's own setting is flipped, so a mixed selection swaps both ways rather
				' than all ending up with one value.
				For Each shape As Microsoft.Office.Interop.PowerPoint.Shape In pres.Slides.FindBySlideID(link.SlideId).Shapes
					If shape.Id = link.ShapeId Then
						If shape.LinkFormat.AutoUpdate = Microsoft.Office.Interop.PowerPoint.PpUpdateOption.ppUpdateOptionAutomatic Then
							shape.LinkFormat.AutoUpdate = Microsoft.Office.Interop.PowerPoint.PpUpdateOption.ppUpdateOptionManual
						Else
							shape.LinkFormat.AutoUpdate = Microsoft.Office.Interop.PowerPoint.PpUpdateOption.ppUpdateOptionAutomatic
						End If
					End If
				Next
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		Next

		RefreshLinks()

	End Sub

	Private Sub UpdateNow_Click(sender As Object, e As RoutedEventArgs)

		If SelectedLinks.Count = 0 Then
			MsgBox(CStr(TryFindResource("LinkListMsgNothingSelected")))
			Exit Sub
		End If

		For Each link In SelectedLinks
			Try
				For Each shape As Microsoft.Office.Interop.PowerPoint.Shape In pres.Slides.FindBySlideID(link.SlideId).Shapes
					If shape.Id = link.ShapeId Then
						' Update reloads the shape's content from its source immediately.
						shape.LinkFormat.Update()
					End If
				Next
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		Next

		RefreshLinks()

	End Sub

	Private Sub BreakLinks_Click(sender As Object, e As RoutedEventArgs)

		If SelectedLinks.Count = 0 Then
			MsgBox(CStr(TryFindResource("LinkListMsgNothingSelected")))
			Exit Sub
		End If

		For Each link In SelectedLinks
			Try
				For Each shape As Microsoft.Office.Interop.PowerPoint.Shape In pres.Slides.FindBySlideID(link.SlideId).Shapes
					If shape.Id = link.ShapeId Then
						' A broken link no longer has a source, so the following RefreshLinks
						' drops this shape from the list.
						shape.LinkFormat.BreakLink()
					End If
				Next
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		Next

		RefreshLinks()

	End Sub

	''' <summary>
	''' The actions work on SelectedLinks, which follows the rows selected in the grid.
	''' </summary>
	Private Sub LinkListDataGrid_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
		' Copies the grid's selection into a new collection, replacing SelectedLinks so bindings
		' see the change.
		SelectedLinks = New ObservableCollection(Of LinkListEntry)(LinkListDataGrid.SelectedItems.Cast(Of LinkListEntry))
	End Sub

	Private Sub Toggle_Click(sender As Object, e As RoutedEventArgs)
		' Counts alone decide: if every row is selected the selection is cleared, otherwise all
		' rows are selected, e.g. 3 of 5 selected leads to SelectAll.
		If SelectedLinks.Count = Links.Count Then
			LinkListDataGrid.SelectedItems.Clear()
		Else
			LinkListDataGrid.SelectAll()
		End If
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedLinks)))
	End Sub

End Class
