' A WPF user control that edits a PowerPoint presentation's advanced options and keeps them as
' string tags on that presentation. On Loaded it reads each tag into checkboxes and dependency
' properties. Click, Checked and text handlers then write each user change straight back to its
' tag, so the tags are what lasts and the properties only mirror them. Callbacks and objects set
' by the host are kept in fields and pushed to every ReferenceEdit that GetReferenceEdits returns.
' The read-only "global custom sort" properties read the tags on each get, so handlers raise
' PropertyChanged for them by hand after writing the tag they depend on.
Imports RenleDex
Imports System.Windows.Controls
Imports System.Windows.Input

Imports System.ComponentModel
Imports System.Windows
Imports System.Collections.ObjectModel
Imports GarveVio
Imports GarveVio.PowerpointFunctions
Imports Microsoft.Office.Interop.PowerPoint
Imports SlideFabLogic

Partial Public Class Advanced
    Inherits RenleDex.UserControlLocalizable
    Implements INotifyPropertyChanged


    'Dependency Properties
    Public Shared ReadOnly _DisableRefresh As DependencyProperty = DependencyProperty.Register("DisableRefresh", GetType(Boolean), GetType(Advanced))
    ''' <summary>
    ''' Registered with no metadata, so each Boolean property starts as False until Loaded or a
    ''' binding sets it.
    ''' </summary>
    Public Shared ReadOnly _CreateSections As DependencyProperty = DependencyProperty.Register("CreateSections", GetType(Boolean), GetType(Advanced))
    Public Shared ReadOnly _DecomposeOutput As DependencyProperty = DependencyProperty.Register("DecomposeOutput", GetType(Boolean), GetType(Advanced))
    Public Shared ReadOnly _AlsoSavePDF As DependencyProperty = DependencyProperty.Register("AlsoSavePDF", GetType(Boolean), GetType(Advanced))
    Public Shared ReadOnly _OpenExcelAutomatically As DependencyProperty = DependencyProperty.Register("OpenExcelAutomatically", GetType(Boolean), GetType(Advanced))
    ''' <summary>
    ''' With no metadata the String properties start as Nothing.
    ''' </summary>
    Public Shared ReadOnly _DecomposeOutputFilenameAddress As DependencyProperty = DependencyProperty.Register("DecomposeOutputFilenameAddress", GetType(String), GetType(Advanced))
    Public Shared ReadOnly _ExcludeHiddenSlides As DependencyProperty = DependencyProperty.Register("ExcludeHiddenSlides", GetType(Boolean), GetType(Advanced))
    Public Shared ReadOnly _CustomSortOrder As DependencyProperty = DependencyProperty.Register("CustomSortOrder", GetType(Boolean), GetType(Advanced))
    Public Shared ReadOnly _CustomSortGlobally As DependencyProperty = DependencyProperty.Register("CustomSortGlobally", GetType(Boolean), GetType(Advanced))
    ''' <summary>
    ''' With no metadata the default is the enum's zero value, Ascending, which Loaded keeps when no
    ''' direction tag is stored.
    ''' </summary>
    Public Shared ReadOnly _CustomSortOrderDirection As DependencyProperty = DependencyProperty.Register("CustomSortOrderDirection", GetType(ListSortDirection), GetType(Advanced))
    Public Shared ReadOnly _CustomSortOrderCellAddress As DependencyProperty = DependencyProperty.Register("CustomSortOrderCellAddress", GetType(String), GetType(Advanced))


    Public Property LicenseValidation As LicenseValidation

    ''' <summary>
    ''' Parameterless callback type used by the three Run… hook properties below.
    ''' </summary>
    Delegate Sub SomeSub()

    Public Event PropertyChanged(obj As Object, pcea As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raised from ReferenceEditGotFocusAction with the focused ReferenceEdit as sender, so the
    ''' host can tell which of the two got focus.
    ''' </summary>
    Public Event ReferenceEditGotFocus As EventHandler

    ''' <summary>
    ''' Backing fields for the forwarding properties below; the field keeps the last value so the
    ''' getters can return it.
    ''' </summary>
    Private _WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate
    Private _AutoCompleteSuggestionSetCallback As ReferenceEdit.GetAutoCompleteSuggestionSetDelegate
    Private _PPT As Microsoft.Office.Interop.PowerPoint.Application
    Private _ExcelSelectionInsert As Action(Of ReferenceEdit)

    Public Property RunBeforeClose As SomeSub
    Public Property RunAfterClosedCancelled As SomeSub
    Public Property RunAfterClosedNotCancelled As SomeSub
    Public Property OpenWorkbookNames As ObservableCollection(Of String)

    Public ReadOnly Property GlobalCustomSortEnabled() As Boolean
        Get
            ' Reads the tags, not the dependency properties, so it matches what is stored. A
            ' missing or empty globally tag counts as global because only the exact text "False"
            ' turns it off. For example, tags "True" and "" give True, and "True" and "False" give
            ' False.
            If True.ToString = ReadTag(ActivePresentation, "SLIDEFAB_CUSTOMSORTORDER") Then
                Return False.ToString <> ReadTag(ActivePresentation, "SLIDEFAB_CUSTOMSORTGLOBALLY")
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property GlobalCustomSortAndOutputDecomposeEnabled() As Boolean
        Get
            ' And does not short-circuit, so the tags are read even when DecomposeOutput is False.
            ' Nothing raises this on its own; the click and radio handlers raise it after writing
            ' a tag it depends on.
            Return GlobalCustomSortEnabled And DecomposeOutput
        End Get
    End Property

    Public ReadOnly Property GlobalCustomSortAndCreateSectionsEnabled() As Boolean
        Get
            Return GlobalCustomSortEnabled And CreateSections
        End Get
    End Property

    Property WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate
        Get
            Return _WBCallBack
        End Get
        Set(value As ExcelCallBackHelper.GetWorkbookDelegate)
            ' The value is stored and also copied into each ReferenceEdit, so a ReferenceEdit left
            ' out of GetReferenceEdits never gets the workbook callback.
            _WBCallBack = value
            For Each refEdit In GetReferenceEdits()
                refEdit.WBCallBack = value
            Next
        End Set
    End Property

    Property AutoCompleteSuggestionSetCallback As ReferenceEdit.GetAutoCompleteSuggestionSetDelegate
        Get
            Return _AutoCompleteSuggestionSetCallback
        End Get
        Set(value As ReferenceEdit.GetAutoCompleteSuggestionSetDelegate)
            ' Same forwarding pattern as WBCallBack: stored here, then handed to each listed
            ' ReferenceEdit.
            _AutoCompleteSuggestionSetCallback = value
            For Each refEdit In GetReferenceEdits()
                refEdit.AutoCompleteSuggestionSetCallback = value
            Next
        End Set
    End Property

    Public Property PPT As Microsoft.Office.Interop.PowerPoint.Application
        Set(value As Microsoft.Office.Interop.PowerPoint.Application)
            ' Every ReferenceEdit gets the same PowerPoint application object that is kept here.
            _PPT = value
            For Each refEdit In GetReferenceEdits()
                refEdit.PPT = value
            Next
        End Set
        Get
            Return _PPT
        End Get
    End Property

    Public Property ActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation

    Public Property DisableRefresh As Boolean
        Get
            ' GetValue returns Object and is converted implicitly to the property type; the other
            ' wrappers below work the same way.
            Return GetValue(_DisableRefresh)
        End Get
        Set(value As Boolean)
            SetValue(_DisableRefresh, value)
            ' PropertyChanged is raised only when code goes through this wrapper. A binding that
            ' writes the dependency property directly bypasses it.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DisableRefresh"))
        End Set
    End Property

    Public Property CreateSections As Boolean
        Get
            Return GetValue(_CreateSections)
        End Get
        Set(value As Boolean)
            SetValue(_CreateSections, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CreateSections"))
        End Set
    End Property

    Public Property DecomposeOutput As Boolean
        Get
            Return GetValue(_DecomposeOutput)
        End Get
        Set(value As Boolean)
            SetValue(_DecomposeOutput, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DecomposeOutput"))
        End Set
    End Property

    Public Property AlsoSavePDF As Boolean
        Get
            Return GetValue(_AlsoSavePDF)
        End Get
        Set(value As Boolean)
            SetValue(_AlsoSavePDF, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlsoSavePDF"))
        End Set
    End Property

    Public Property OpenExcelAutomatically As Boolean
        Get
            Return GetValue(_OpenExcelAutomatically)
        End Get
        Set(value As Boolean)
            SetValue(_OpenExcelAutomatically, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OpenExcelAutomatically"))
        End Set
    End Property

    Public Property DecomposeOutputFilenameAddress As String
        Get
            Return GetValue(_DecomposeOutputFilenameAddress)
        End Get
        Set(value As String)
            SetValue(_DecomposeOutputFilenameAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DecomposeOutputFilenameAddress"))
        End Set
    End Property

    Property ExcelSelectionInsert As Action(Of ReferenceEdit)
        Set(value As Action(Of ReferenceEdit))
            ' The ReferenceEdits are updated before the field is stored, which the getter reads
            ' back.
            For Each refEdit In GetReferenceEdits()
                refEdit.ExcelSelectionInsertCallback = value
            Next
            _ExcelSelectionInsert = value
        End Set
        Get
            Return _ExcelSelectionInsert
        End Get
    End Property

    Public Sub SetPathHandling(ByRef pathHandling As PathHandling)
        ' Passes the host's path handling object to the PowerPoint file picker. Loaded later sets
        ' its ReferencePath when the relative mode tag is on.
        PathSelectPowerpointFile.PathHandling = pathHandling
    End Sub

    Public Sub New(ByVal localeName As String, ByVal p As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef validation As LicenseValidation)
        ' The locale goes to the localizable base before InitializeComponent builds the named
        ' controls used below.
        MyBase.New(localeName)

        InitializeComponent()

        ActivePresentation = p

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me

        Me.LicenseValidation = validation

        Me.Notifications.Locale = localeName
        Me.Notifications.LicenseValidation = validation
        ' Both ReferenceEdits get this control as Host, and their GotFocus events are forwarded
        ' through ReferenceEditGotFocus.
        DecomposeOutputFilename.Host = Me
        CustomSortOrderCell.Host = Me

        AddHandler DecomposeOutputFilename.GotFocus, AddressOf ReferenceEditGotFocusAction
        AddHandler CustomSortOrderCell.GotFocus, AddressOf ReferenceEditGotFocusAction

        ' This default holds only until Loaded replaces it with the stored tag.
        CustomSortGlobally = True

    End Sub

    ''' <summary>
    ''' Overloads shadows the base property, so only a set made through this type also updates
    ''' Notifications. A set through a base-class reference skips it.
    ''' </summary>
    Public Overloads Property Locale As String
        Get
            Return MyBase.Locale
        End Get
        Set(value As String)
            MyBase.Locale = value
            Me.Notifications.Locale = value
        End Set
    End Property


    Private Sub ReferenceEditGotFocusAction(sender As Object, e As EventArgs)
        RaiseEvent ReferenceEditGotFocus(sender, e)
    End Sub

    ''' <summary>
    ''' Cleared during Loaded so that filling the path picker from the tags does not make
    ''' PathSelectPowerpointFile_TextChange write those same tags back.
    ''' </summary>
    Dim _eventsEnabled As Boolean = True

    Private Sub InputOutput_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        _eventsEnabled = False

        'Load ByRefs from Powerpoint slides
        If True.ToString = ReadTag(ActivePresentation, "SLIDEFAB_POWERPOINTFILEPATHSELECTMODERELATIVE") Then
            ' In relative mode the reference path is set to the presentation's folder before Text
            ' is filled. That way the stored relative name resolves against where the presentation
            ' now is.
            PathSelectPowerpointFile.PathHandling.ReferencePath = ActivePresentation.Path
            PathSelectPowerpointFile.Text = ReadTag(ActivePresentation, "SLIDEFAB_POWERPOINTFILENAMERELATIVE")
        Else
            PathSelectPowerpointFile.Text = ReadTag(ActivePresentation, "SLIDEFAB_POWERPOINTFILENAMEABSOLUTE")
        End If

        ' Text-changed handling is turned off while the stored address goes in, so loading does
        ' not count as an edit.
        DecomposeOutputFilename.TextChangedEventEnabled = False
        DecomposeOutputFilenameAddress = ReadTag(ActivePresentation, "SLIDEFAB_DECOMPOSEOUTPUTFILENAME")
        DecomposeOutputFilename.TextChangedEventEnabled = True
        ' Setting IsChecked in code does not raise Click, so these loads do not write their tags
        ' back. Only the exact text "True" checks a box; a missing tag leaves it unchecked.
        CBAlsoSavePDF.IsChecked = ReadTag(ActivePresentation, "SLIDEFAB_ALSOSAVEPDF").Equals(True.ToString)

        CustomSortOrderCell.TextChangedEventEnabled = False
        ' _ActivePresentation is the backing field of the auto-implemented ActivePresentation
        ' property, so it is the same presentation.
        CustomSortOrderCellAddress = ReadTag(_ActivePresentation, "SLIDEFAB_CUSTOMSORTORDERDIRECTIONCELL")
        CustomSortOrderCell.TextChangedEventEnabled = True


        CBDisableRefresh.IsChecked = ReadTag(ActivePresentation, "SLIDEFAB_DISABLEREFRESH").Equals(True.ToString)
        CBCreateSections.IsChecked = ReadTag(ActivePresentation, "SLIDEFAB_CREATESECTIONS").Equals(True.ToString)
        CBDecomposeOutput.IsChecked = ReadTag(ActivePresentation, "SLIDEFAB_DECOMPOSEOUTPUT").Equals(True.ToString)
        OpenExcelAutomatically = ReadTag(ActivePresentation, "SLIDEFAB_OPENEXCELSOURCEAUTOMATICALLY").Equals(True.ToString)

        ' Checked fires on any change to IsChecked, not only on user input. Binding this checks
        ' the global or (inverted) the local radio, and its handler writes the same tag back during
        ' load. Before the control is loaded the handlers write nothing, so the constructor's
        ' default does not overwrite a stored local sort.
        ExcludeHiddenSlides = (True.ToString = ReadTag(_ActivePresentation, "SLIDEFAB_EXCLUDEHIDDENSLIDES"))
        CustomSortOrder = (True.ToString = ReadTag(_ActivePresentation, "SLIDEFAB_CUSTOMSORTORDER"))
        ' Uses the same rule as GlobalCustomSortEnabled, where anything except "False", including
        ' no tag, means global.
        CustomSortGlobally = (False.ToString <> ReadTag(_ActivePresentation, "SLIDEFAB_CUSTOMSORTGLOBALLY"))
        Dim tmpSortOrderDirection As String = ReadTag(_ActivePresentation, "SLIDEFAB_CUSTOMSORTORDERDIRECTION")
        ' A tag that is Nothing or empty compares equal to Nothing, so the default direction
        ' stays. A stored number such as "1" is converted implicitly to Descending.
        If tmpSortOrderDirection <> Nothing Then CustomSortOrderDirection = tmpSortOrderDirection

        ' Turned back on only after every control is filled, so later user text changes in the
        ' path picker are saved.
        _eventsEnabled = True


    End Sub

    Private Sub PathSelectPowerpointFile_TextChange(sender As Object, e As Controls.TextChangedEventArgs)
        If _eventsEnabled = True Then
            ' Writes both the absolute and the relative form on every change, so switching the
            ' mode later still finds a current name for either form.
            WriteTag(ActivePresentation, "SLIDEFAB_POWERPOINTFILENAMEABSOLUTE", PathSelectPowerpointFile.AbsolutePath)
            WriteTag(ActivePresentation, "SLIDEFAB_POWERPOINTFILENAMERELATIVE", PathSelectPowerpointFile.RelativePath)
            WriteTag(ActivePresentation, "SLIDEFAB_POWERPOINTFILEPATHSELECTMODERELATIVE", PathSelectPowerpointFile.IsRelativePath.ToString)
        End If
    End Sub

    Private Sub PathSelectPowerpointFile_PathSelectModeChange(sender As Object, e As EventArgs)
        ' Only the mode flag is written here, with no _eventsEnabled check. The two stored names
        ' are left as they are.
        WriteTag(ActivePresentation, "SLIDEFAB_POWERPOINTFILEPATHSELECTMODERELATIVE", PathSelectPowerpointFile.IsRelativePath.ToString)
    End Sub

    Private Sub DisableRefresh_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedBox As CheckBox = CType(sender, CheckBox)
        ' An indeterminate checkbox (Nothing) is stored as "False". Tags therefore only ever hold
        ' "True" or "False", which is what Loaded compares against.
        WriteTag(ActivePresentation, "SLIDEFAB_DISABLEREFRESH", clickedBox.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    Private Sub CreateSections_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedBox As CheckBox = CType(sender, CheckBox)
        WriteTag(ActivePresentation, "SLIDEFAB_CREATESECTIONS", clickedBox.IsChecked.GetValueOrDefault(False).ToString)
        ' GlobalCustomSortAndCreateSectionsEnabled depends on CreateSections, so bindings to it
        ' are told to re-read.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GlobalCustomSortAndCreateSectionsEnabled"))
    End Sub
    Private Sub DecomposeOutput_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedBox As CheckBox = CType(sender, CheckBox)
        WriteTag(ActivePresentation, "SLIDEFAB_DECOMPOSEOUTPUT", clickedBox.IsChecked.GetValueOrDefault(False).ToString)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GlobalCustomSortAndOutputDecomposeEnabled"))
    End Sub

    Private Sub AlsoSavePDF_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedBox As CheckBox = CType(sender, CheckBox)
        ' No combined property uses AlsoSavePDF, so only the tag is written.
        WriteTag(ActivePresentation, "SLIDEFAB_ALSOSAVEPDF", clickedBox.IsChecked.GetValueOrDefault(False).ToString)

    End Sub

    Public Sub SetRangeValidityCheck(ByRef rangeValidityCheck As RangeValidityCheck)
        For Each refEdit In GetReferenceEdits()
            ' Every listed ReferenceEdit gets the same range check object.
            refEdit.RangeValidityCheck = rangeValidityCheck
        Next
    End Sub

    Private Sub CBOpenWorkbookAutomatically_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedBox As CheckBox = CType(sender, CheckBox)
        WriteTag(ActivePresentation, "SLIDEFAB_OPENEXCELSOURCEAUTOMATICALLY", clickedBox.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    Private Sub SetDecomposeOutputFilenameAddress(sender As Object, e As Controls.TextChangedEventArgs)
        ' Writes the editor's text on each call, with no _eventsEnabled check.
        WriteTag(ActivePresentation, "SLIDEFAB_DECOMPOSEOUTPUTFILENAME", DecomposeOutputFilename.Text)
    End Sub

    'Easy to copy & paste method for ReferenceEdits to add, as long as we list all refedits here
    Public Function GetReferenceEdits() As List(Of ReferenceEdit)
        ' A new list is built on each call, in this fixed order. Host assignment and GotFocus
        ' wiring in the constructor are done separately and must be added there too.
        Return New List(Of ReferenceEdit) From {DecomposeOutputFilename, CustomSortOrderCell}
    End Function

    Public Property ExcludeHiddenSlides As Boolean
        Get
            Return GetValue(_ExcludeHiddenSlides)
        End Get
        Set(value As Boolean)
            SetValue(_ExcludeHiddenSlides, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExcludeHiddenSlides"))
        End Set
    End Property

    Private Sub CBExcludeHiddenSlides_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedBox As CheckBox = CType(sender, CheckBox)
        WriteTag(ActivePresentation, "SLIDEFAB_EXCLUDEHIDDENSLIDES", clickedBox.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    Public Property CustomSortOrder As Boolean
        Get
            Return GetValue(_CustomSortOrder)
        End Get
        Set(value As Boolean)
            SetValue(_CustomSortOrder, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomSortOrder"))
        End Set
    End Property


    Private Sub CBCustomSortOrder_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedBox As CheckBox = CType(sender, CheckBox)
        ' The tag is written before the notifications, because the combined properties read this
        ' tag on their next get.
        WriteTag(ActivePresentation, "SLIDEFAB_CUSTOMSORTORDER", clickedBox.IsChecked.GetValueOrDefault(False).ToString)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GlobalCustomSortAndCreateSectionsEnabled"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GlobalCustomSortAndOutputDecomposeEnabled"))

    End Sub

    Public Property CustomSortGlobally As Boolean
        Get
            Return GetValue(_CustomSortGlobally)
        End Get
        Set(value As Boolean)
            SetValue(_CustomSortGlobally, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomSortGlobally"))
        End Set
    End Property

    Private Sub CustomSortGlobally_Checked(sender As Object, e As RoutedEventArgs)
        ' Before Loaded the radio can be checked by the binding or by the constructor's default.
        ' The guard keeps those changes from writing.
        If Not IsLoaded Then Exit Sub
        WriteTag(ActivePresentation, "SLIDEFAB_CUSTOMSORTGLOBALLY", True.ToString)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomSortGlobally"))
        ' Raised after WriteTag so that GlobalCustomSortEnabled, which reads the tag, already sees
        ' the new value when bindings re-read.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GlobalCustomSortAndCreateSectionsEnabled"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GlobalCustomSortAndOutputDecomposeEnabled"))
    End Sub

    Private Sub CustomSortLocally_Checked(sender As Object, e As RoutedEventArgs)
        If Not IsLoaded Then Exit Sub
        ' "False" is the only stored value that GlobalCustomSortEnabled and Loaded treat as local.
        WriteTag(ActivePresentation, "SLIDEFAB_CUSTOMSORTGLOBALLY", False.ToString)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomSortGlobally"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GlobalCustomSortAndCreateSectionsEnabled"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GlobalCustomSortAndOutputDecomposeEnabled"))
    End Sub

    Public Property CustomSortOrderDirection As ListSortDirection
        Get
            Return GetValue(_CustomSortOrderDirection)
        End Get
        Set(value As ListSortDirection)
            SetValue(_CustomSortOrderDirection, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomSortOrderDirection"))

        End Set
    End Property

    ''' <summary>
    ''' The item raises Selected before the list box hands its value to CustomSortOrderDirection, so
    ''' the picked item's own direction is stored, as its number.
    ''' </summary>
    Private Sub SelectCustomSortOrderDirection(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Loaded converts this number back into a ListSortDirection.
        WriteTag(ActivePresentation, "SLIDEFAB_CUSTOMSORTORDERDIRECTION", CInt(DirectCast(sender, ListBoxItem).Tag))
    End Sub

    Public Property CustomSortOrderCellAddress As String
        Get
            Return GetValue(_CustomSortOrderCellAddress)
        End Get
        Set(value As String)
            SetValue(_CustomSortOrderCellAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomSortOrderCellAddress"))
        End Set
    End Property

    Private Sub SetCustomSortOrderCellAddress(sender As Object, e As RoutedEventArgs)
        ' The key says DIRECTIONCELL but holds the sort order cell address. Loaded reads it from
        ' the same key, so both sides must keep that name.
        WriteTag(ActivePresentation, "SLIDEFAB_CUSTOMSORTORDERDIRECTIONCELL", CustomSortOrderCell.Text)
    End Sub

    Private Sub CustomSortOrderDirection_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub ShowCustomVBAWindow_Click(sender As Object, e As RoutedEventArgs)
        Dim codeEditor As New CodeEditorWindow(MyBase.Locale)
        ' The editor opens with the code currently stored in the two tags.
        codeEditor.CodeRunBeforeAssignment = ReadTag(ActivePresentation, "SLIDEFAB_CODEBEFOREASSIGNMENT")
        codeEditor.CodeRunAfterAssignment = ReadTag(ActivePresentation, "SLIDEFAB_CODEAFTERASSIGNMENT")
        Dim thisEditor As CodeEditorWindow = codeEditor
        ' ShowDialog returns a nullable Boolean. The tags are rewritten only on True, so
        ' cancelling or closing leaves the stored code as it was.
        If thisEditor.ShowDialog() = True Then
            WriteTag(ActivePresentation, "SLIDEFAB_CODEBEFOREASSIGNMENT", thisEditor.CodeRunBeforeAssignment)
            WriteTag(ActivePresentation, "SLIDEFAB_CODEAFTERASSIGNMENT", thisEditor.CodeRunAfterAssignment)
        End If
    End Sub

    Public Sub StopPathCheck()
        ' Forwards to the path picker's StopTimer; this control keeps no timer of its own.
        PathSelectPowerpointFile.StopTimer()

    End Sub


End Class
