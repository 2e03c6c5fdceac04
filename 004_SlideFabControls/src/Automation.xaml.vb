' Binds three reference edit fields (model base, variants, variant condition) and a filtering
' pivot field text to tags stored on the active PowerPoint presentation. Assigning
' ActivePresentation reads each tag into a dependency property, and the Set handlers write an
' edit's current text back into its tag. The PowerPoint application, the range validity check and
' the Excel callbacks given to this control are passed on to all three edits through
' GetReferenceEdits. The two computed read-only properties have no storage, so PropertyChanged is
' raised for them by hand whenever an address they read changes.
Imports Microsoft.Office.Interop.PowerPoint
Imports System.ComponentModel
Imports RenleDex
Imports System.Windows
Imports System.Windows.Controls
Imports GarveVio
Imports SlideFabLogic

Partial Public Class Automation

    Inherits RenleDex.UserControlLocalizable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by hand for the dependency-backed properties and for the computed ones, which cannot
    ''' notify on their own.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Re-raised from any of the three edits, with the focused edit kept as sender.
    ''' </summary>
    Public Event ReferenceEditGotFocus As EventHandler

    Public Property LicenseValidation As SlideFabLogic.LicenseValidation

    ''' <summary>
    ''' The license object is stored on this control and also handed to Notifications, so both see
    ''' the same instance.
    ''' </summary>
    Public Sub New(locale As String, ByRef licenseValidation As SlideFabLogic.LicenseValidation)
        MyBase.New(locale)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me
        Me.LicenseValidation = licenseValidation


        ' Each edit gets this control as its host before any callback or presentation is assigned.
        ModelBase.Host = Me
        Variants.Host = Me
        VariantCondition.Host = Me

        Notifications.Locale = locale
        Notifications.LicenseValidation = licenseValidation


        ' One shared handler serves all three edits, so listeners get a single event whichever
        ' field took focus.
        AddHandler ModelBase.GotFocus, AddressOf ReferenceEditGotFocusAction
        AddHandler Variants.GotFocus, AddressOf ReferenceEditGotFocusAction
        AddHandler VariantCondition.GotFocus, AddressOf ReferenceEditGotFocusAction

    End Sub

    ''' <summary>
    ''' Keeps Notifications on the same locale as the base control whenever the locale changes after
    ''' construction.
    ''' </summary>
    Property Locale As String
        Get
            Return MyBase.Locale
        End Get
        Set(value As String)
            MyBase.Locale = value
            Notifications.Locale = value
        End Set
    End Property

    Private Sub ReferenceEditGotFocusAction(sender As Object, e As EventArgs)
        RaiseEvent ReferenceEditGotFocus(sender, e)
    End Sub

    ''' <summary>
    ''' Backing fields for callbacks that are copied into every edit when set; later edits only see
    ''' a value after the setter runs again.
    ''' </summary>
    Private _ExcelSelectionInsert As Action(Of ReferenceEdit)
    Private _WBCallBack As GarveVio.ExcelCallBackHelper.GetWorkbookDelegate
    Private _AutoCompleteSuggestionSetCallback As ReferenceEdit.GetAutoCompleteSuggestionSetDelegate
    Public Property ExcelSelectionInsert As Action(Of ReferenceEdit)
        Get
            Return _ExcelSelectionInsert
        End Get
        Set(value As Action(Of ReferenceEdit))
            ' Pushes the new callback into each edit before storing it locally; the getter returns
            ' only the stored copy.
            For Each referenceEdit In GetReferenceEdits()
                referenceEdit.ExcelSelectionInsertCallback = value
            Next
            _ExcelSelectionInsert = value
        End Set
    End Property

    Public Property WBCallBack As GarveVio.ExcelCallBackHelper.GetWorkbookDelegate
        Get
            Return _WBCallBack
        End Get
        Set(value As GarveVio.ExcelCallBackHelper.GetWorkbookDelegate)
            _WBCallBack = value
            For Each referenceEdit In GetReferenceEdits()
                referenceEdit.WBCallBack = value
            Next
        End Set
    End Property

    Public Property AutoCompleteSuggestionSetCallback As ReferenceEdit.GetAutoCompleteSuggestionSetDelegate
        Get
            Return _AutoCompleteSuggestionSetCallback
        End Get
        Set(value As ReferenceEdit.GetAutoCompleteSuggestionSetDelegate)
            _AutoCompleteSuggestionSetCallback = value
            For Each referenceEdit In GetReferenceEdits()
                referenceEdit.AutoCompleteSuggestionSetCallback = value
            Next
        End Set
    End Property

    Private _PPT As Microsoft.Office.Interop.PowerPoint.Application
    ''' <summary>
    ''' Setting the application passes the same instance to all three edits.
    ''' </summary>
    Public Property PPT As Microsoft.Office.Interop.PowerPoint.Application
        Get
            Return _PPT
        End Get
        Set(value As Microsoft.Office.Interop.PowerPoint.Application)
            _PPT = value
            For Each referenceEdit In GetReferenceEdits()
                referenceEdit.PPT = value
            Next
        End Set
    End Property

    Private _ActivePresentation As Presentation
    Public Property ActivePresentation As Presentation
        Get
            Return _ActivePresentation
        End Get
        Set(value As Presentation)
            _ActivePresentation = value
            ' A non-null presentation reloads all four values from its tags, replacing whatever
            ' the previous presentation left behind.
            If Not IsNothing(value) Then

                _ActivePresentation = value
                ' Text-change handling on the edit is switched off around this programmatic load
                ' and restored right after, so only user edits go through that path.
                ModelBase.TextChangedEventEnabled = False
                ModelBaseAddress = PowerpointFunctions.ReadTag(_ActivePresentation, "SLIDEFAB_MODELBASE")
                ModelBase.TextChangedEventEnabled = True

                Variants.TextChangedEventEnabled = False
                VariantsAddress = PowerpointFunctions.ReadTag(_ActivePresentation, "SLIDEFAB_VARIANTS")
                Variants.TextChangedEventEnabled = True

                VariantCondition.TextChangedEventEnabled = False
                VariantConditionAddress = PowerpointFunctions.ReadTag(_ActivePresentation, "SLIDEFAB_VARIANTCONDITION")
                VariantCondition.TextChangedEventEnabled = True

                ' The filtering field has no edit control, so it is loaded without suppressing
                ' text-change handling.
                FilteringPivotField = PowerpointFunctions.ReadTag(_ActivePresentation, "SLIDEFAB_FILTERINGPIVOTFIELD")


            Else
                _ActivePresentation = Nothing
                ' In VB string comparison Nothing equals the empty string, so this is true only
                ' for a non-empty address; an empty one is left as it is.
                If ModelBaseAddress <> Nothing Then
                    ModelBase.TextChangedEventEnabled = False
                    ModelBaseAddress = Nothing
                    ModelBase.TextChangedEventEnabled = True
                End If

                If VariantsAddress <> Nothing Then
                    Variants.TextChangedEventEnabled = False
                    VariantsAddress = Nothing
                    Variants.TextChangedEventEnabled = True
                End If

                If VariantConditionAddress <> Nothing Then
                    VariantCondition.TextChangedEventEnabled = False
                    VariantConditionAddress = Nothing
                    VariantCondition.TextChangedEventEnabled = True
                End If

                ' Cleared to an empty string rather than Nothing, unlike the three addresses.
                FilteringPivotField = ""

            End If
        End Set

    End Property

    '<summary>
    ' Additonal Dependency Properties
    '</summary>
    Public Shared ReadOnly _ModelBaseAddress As DependencyProperty = DependencyProperty.Register(
"ModelBaseAddress",
GetType(String),
GetType(Automation))

    ''' <summary>
    ''' Changing the model base also changes both computed properties, so three notifications follow
    ''' each set: for example, going from Nothing to "A1" flips PivotFilterVisibility from False to
    ''' True.
    ''' </summary>
    Property ModelBaseAddress As String
        Get
            Return GetValue(_ModelBaseAddress)
        End Get
        Set(value As String)
            SetValue(_ModelBaseAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ModelBaseAddress"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ModelBaseAndVariantNotNullRequired"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PivotFilterVisibility"))
        End Set
    End Property

    Public Shared ReadOnly _FilteringPivotField As DependencyProperty = DependencyProperty.Register(
"FilteringPivotField",
GetType(String),
GetType(Automation))

    Property FilteringPivotField As String
        Get
            Return GetValue(_FilteringPivotField)
        End Get
        Set(value As String)
            SetValue(_FilteringPivotField, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FilteringPivotField"))
        End Set
    End Property

    Private Sub SetModelBaseAddress(sender As Object, e As RoutedEventArgs)
        ' Writes the edit's live text, not the dependency property value, then refreshes the two
        ' computed properties that depend on the model base.
        Call PowerpointFunctions.WriteTag(ActivePresentation, "SLIDEFAB_MODELBASE", ModelBase.Text)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ModelBaseAndVariantNotNullRequired"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PivotFilterVisibility"))

    End Sub

    'VariantsAddress
    Public Shared ReadOnly _VariantsAddress As DependencyProperty = DependencyProperty.Register(
"VariantsAddress",
GetType(String),
GetType(Automation))

    Property VariantsAddress As String
        Get
            Return GetValue(_VariantsAddress)
        End Get
        Set(value As String)
            ' Only ModelBaseAndVariantNotNullRequired reads this address, so PivotFilterVisibility
            ' is not re-notified here.
            SetValue(_VariantsAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("VariantsAddress"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ModelBaseAndVariantNotNullRequired"))

        End Set
    End Property

    Private Sub SetVariantsAddress(sender As Object, e As RoutedEventArgs)
        Call PowerpointFunctions.WriteTag(ActivePresentation, "SLIDEFAB_VARIANTS", Variants.Text)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ModelBaseAndVariantNotNullRequired"))

    End Sub

    'VariantConditionAddress
    Public Shared ReadOnly _VariantConditionAddress As DependencyProperty = DependencyProperty.Register(
"VariantConditionAddress",
GetType(String),
GetType(Automation))

    Property VariantConditionAddress As String
        Get
            Return GetValue(_VariantConditionAddress)
        End Get
        Set(value As String)
            ' Neither computed property reads this address, so only its own change is announced.
            SetValue(_VariantConditionAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("VariantConditionAddress"))

        End Set
    End Property

    Private Sub SetVariantConditionAddress(sender As Object, e As RoutedEventArgs)
        ' Writes the tag only; no computed property depends on the condition.
        Call PowerpointFunctions.WriteTag(ActivePresentation, "SLIDEFAB_VARIANTCONDITION", VariantCondition.Text)
    End Sub

    ''<summary>
    '' Add all needed ReferenceEdit
    ''</summary>
    Function GetReferenceEdits() As List(Of ReferenceEdit)
        ' Builds a new list on each call in the fixed order ModelBase, Variants, VariantCondition;
        ' every fan-out setter in this control goes through it.
        GetReferenceEdits = New List(Of ReferenceEdit)

        GetReferenceEdits.Add(ModelBase)
        GetReferenceEdits.Add(Variants)
        GetReferenceEdits.Add(VariantCondition)
    End Function

    ReadOnly Property PivotFilterVisibility As Boolean
        Get
            ' The length check makes an empty address count as absent: Nothing gives False, ""
            ' gives False, "A1" gives True.
            Return Not IsNothing(ModelBaseAddress) AndAlso ModelBaseAddress.Length > 0
        End Get
    End Property


    Public Sub SetRangeValidityCheck(ByRef rangeValidityCheck As RangeValidityCheck)
        ' All three edits get the same check instance.
        For Each referenceEdit In GetReferenceEdits()
            referenceEdit.RangeValidityCheck = rangeValidityCheck
        Next

    End Sub

    Public ReadOnly Property ModelBaseAndVariantNotNullRequired As Boolean
        Get
            ' Uses VB string equality, so an empty address counts as Nothing: ModelBase "" with
            ' Variants "A1" gives True, and both empty gives False.
            Return ModelBaseAddress <> Nothing OrElse VariantsAddress <> Nothing
        End Get
    End Property

    Private Sub FilteringPivotField_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Saves the dependency property value, so the tag follows whatever value the binding has
        ' pushed into it.
        Call PowerpointFunctions.WriteTag(ActivePresentation, "SLIDEFAB_FILTERINGPIVOTFIELD", FilteringPivotField)
    End Sub


End Class
