' Swaps a control tree's string resource dictionaries to another locale. LoadLocalizedResources
' walks the visual tree. For each UserControlLocalizable, ContentControlLocalizable or
' WindowLocalizable, it replaces every merged dictionary whose Source contains "StringResources."
' with one for the new locale, then stores that locale on the control. Each of the three classes
' calls it with its own Locale from its Loaded handler.
Imports System.Reflection

''' <summary>
''' Shared by the three localizable base classes; Locale is the culture name written into resource
''' paths.
''' </summary>
Public Interface ILocalizable
    Property Locale As String
End Interface
Public Class LocalizableUserControl

    Const stringResourcePathPrefix = "Resources/StringResources."

    Public Shared Sub LoadLocalizedResources(ui As UIElement, locale As String)

        ' Children are handled before the control itself, and localizable descendants receive this
        ' call's locale rather than their own.
        For i = 0 To Media.VisualTreeHelper.GetChildrenCount(ui) - 1
            Dim child As DependencyObject
            child = Media.VisualTreeHelper.GetChild(ui, i)
            If Not IsNothing(child) Then
                If TypeOf child Is UIElement Then
                    LoadLocalizedResources(DirectCast(child, UIElement), locale)
                End If
            End If

        Next

        If TypeOf ui Is UserControlLocalizable _
           OrElse TypeOf ui Is ContentControlLocalizable _
           OrElse TypeOf ui Is WindowLocalizable Then

            Dim control As Controls.Control = DirectCast(ui, Controls.Control)
            Dim newResources As New List(Of ResourceDictionary)


            Dim oldResources As New List(Of ResourceDictionary)

            If control.Resources.MergedDictionaries.Count > 0 Then
                Try
                    ' The second-to-last dot-separated part of the path is the locale:
                    ' "Resources/StringResources.en-US.xaml" with locale "de-DE" becomes
                    ' "Resources/StringResources.de-DE.xaml".
                    For Each stringResouceDictionary In (control.Resources.MergedDictionaries.Where(Function(r) r.Source IsNot Nothing AndAlso r.Source.OriginalString.Contains("StringResources.")))
                        Dim langs() As String = stringResouceDictionary.Source.OriginalString.Split(".")
                        langs(UBound(langs) - 1) = locale
                        Dim newPath = String.Join(".", langs)

                        oldResources.Add(stringResouceDictionary)
                        Dim dictionary = New ResourceDictionary()
                        If newPath.StartsWith("pack://") Then
                            dictionary.Source = New Uri(newPath, UriKind.Absolute)
                        Else
                            dictionary.Source = New Uri("pack://application:,,,/" _
                                    & Assembly.GetAssembly(control.GetType).GetName().Name _
                                    & ";component/" _
                                    & newPath, UriKind.Absolute)
                        End If
                        newResources.Add(dictionary)
                    Next

                    ' Removal waits until the Where query has been fully enumerated, since
                    ' changing MergedDictionaries during that loop would break it; a Source that
                    ' fails to load throws before this point, so the old dictionaries stay.
                    For Each oldReQuery In oldResources
                        control.Resources.MergedDictionaries.Remove(oldReQuery)
                    Next
                    oldResources = Nothing

                    ' The new dictionaries are appended, so for keys also defined in earlier
                    ' merged dictionaries they take precedence.
                    For Each newResource In newResources
                        control.Resources.MergedDictionaries.Add(newResource)
                    Next
                    newResources = Nothing

                Catch ex As Exception

                End Try
                ' Locale is stored even when the swap failed, but only on controls that had merged
                ' dictionaries.
                If TypeOf control Is UserControlLocalizable Then
                    DirectCast(control, UserControlLocalizable).Locale = locale
                ElseIf TypeOf control Is ContentControlLocalizable Then
                    DirectCast(control, ContentControlLocalizable).Locale = locale
                ElseIf TypeOf control Is WindowLocalizable Then
                    DirectCast(control, WindowLocalizable).Locale = locale
                End If
            End If

        End If

    End Sub


End Class

Public Class ContentControlLocalizable
    Inherits ContentControl
    Implements ILocalizable
    ''' <summary>
    ''' Starts at "en-US"; the setter only stores the value, so ReloadLocalization must follow for
    ''' the resources to change.
    ''' </summary>
    Public Property Locale As String Implements ILocalizable.Locale
        Get
            Return _locale
        End Get
        Set(value As String)
            _locale = value
        End Set
    End Property
    Const LocaleDefault = "en-US"
    Private _locale As String

    Public Sub New()
        _locale = LocaleDefault
    End Sub

    Public Sub New(locale As String)
        _locale = LocaleDefault
        Me.Locale = locale
    End Sub

    Public Sub ReloadLocalization()

        LocalizableUserControl.LoadLocalizedResources(Me, Me.Locale)

    End Sub

    ''' <summary>
    ''' Loaded can fire more than once, so resources are reloaded each time the control enters a
    ''' tree.
    ''' </summary>
    Private Sub UserControlLocalizable_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.ReloadLocalization()
    End Sub
End Class

''' <summary>
''' Same locale handling as ContentControlLocalizable, for a Window.
''' </summary>
Public Class WindowLocalizable
    Inherits Window
    Implements ILocalizable

    Public Property Locale As String Implements ILocalizable.Locale
        Get
            Return _locale
        End Get
        Set(value As String)
            _locale = value
        End Set
    End Property
    Const LocaleDefault = "en-US"
    Private _locale As String


    Public Sub New()
        _locale = LocaleDefault
    End Sub

    Public Sub New(locale As String)
        _locale = LocaleDefault
        Me.Locale = locale
    End Sub

    Public Sub ReloadLocalization()

        LocalizableUserControl.LoadLocalizedResources(Me, Me.Locale)

    End Sub


    Private Sub UserControlLocalizable_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.ReloadLocalization()
    End Sub

End Class


''' <summary>
''' Same locale handling as ContentControlLocalizable, for a UserControl.
''' </summary>
Public Class UserControlLocalizable
    Inherits UserControl
    Implements ILocalizable

    Public Property Locale As String Implements ILocalizable.Locale
        Get
            Return _locale
        End Get
        Set(value As String)
            _locale = value
        End Set
    End Property
    Const LocaleDefault = "en-US"
    Private _locale As String


    Public Sub New()
        _locale = LocaleDefault
    End Sub

    Public Sub New(locale As String)
        _locale = LocaleDefault
        Me.Locale = locale
    End Sub

    Public Sub ReloadLocalization()

        LocalizableUserControl.LoadLocalizedResources(Me, Me.Locale)

    End Sub


    Private Sub UserControlLocalizable_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.ReloadLocalization()
    End Sub

End Class
