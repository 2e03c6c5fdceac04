''' <summary>
''' Keeps the user-scoped settings of SlideFabLogic and SlideFabControls in one plain XML file per
''' user (SlideFab\user.settings.xml under the user's application-data folder), each setting under
''' its settings class and name. Application-scoped settings keep their defaults.
''' </summary>
Public Class MySettingsProvider
    Inherits System.Configuration.SettingsProvider

    Public Overrides Property ApplicationName As String = "SlideFab"

    Public Shared ReadOnly Property FilePath As String =
        IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SlideFab", "user.settings.xml")

    ''' <summary>
    ''' The settings class creates its provider without a name, which the base class refuses.
    ''' </summary>
    Public Overrides Sub Initialize(name As String, config As Specialized.NameValueCollection)
        MyBase.Initialize(If(String.IsNullOrEmpty(name), NameOf(MySettingsProvider), name), config)
    End Sub

    Public Overrides Function GetPropertyValues(context As System.Configuration.SettingsContext, collection As System.Configuration.SettingsPropertyCollection) As System.Configuration.SettingsPropertyValueCollection
        Dim stored As Dictionary(Of String, String) = ReadGroup(Load(), CStr(context("GroupName")))
        Dim values As New System.Configuration.SettingsPropertyValueCollection
        For Each p As System.Configuration.SettingsProperty In collection
            ' A value without a stored text takes the property's default.
            Dim v As New System.Configuration.SettingsPropertyValue(p)
            If IsUserScoped(p) AndAlso stored.ContainsKey(p.Name) Then v.SerializedValue = stored(p.Name)
            v.IsDirty = False
            values.Add(v)
        Next
        Return values
    End Function

    Public Overrides Sub SetPropertyValues(context As System.Configuration.SettingsContext, collection As System.Configuration.SettingsPropertyValueCollection)
        Dim doc As XDocument = Load()
        Dim group As String = CStr(context("GroupName"))
        For Each v As System.Configuration.SettingsPropertyValue In collection
            ' A value neither read nor set keeps its stored entry.
            If Not IsUserScoped(v.Property) OrElse Not (v.Deserialized OrElse v.IsDirty) Then Continue For
            doc.Root.Elements("setting").Where(Function(e) e.@group = group AndAlso e.@name = v.Name).Remove()
            ' A value with no serialized text is left out, so it reads back as the default.
            If Not IsNothing(v.SerializedValue) Then doc.Root.Add(<setting group=<%= group %> name=<%= v.Name %>><%= CStr(v.SerializedValue) %></setting>)
        Next
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FilePath))
        doc.Save(FilePath)
    End Sub

    Private Shared Function IsUserScoped(p As System.Configuration.SettingsProperty) As Boolean
        Return p.Attributes.ContainsKey(GetType(System.Configuration.UserScopedSettingAttribute))
    End Function

    Private Shared Function Load() As XDocument
        If IO.File.Exists(FilePath) Then Return XDocument.Load(FilePath)
        Return New XDocument(<settings/>)
    End Function

    Private Shared Function ReadGroup(doc As XDocument, group As String) As Dictionary(Of String, String)
        Return doc.Root.Elements("setting").Where(Function(e) e.@group = group).ToDictionary(Function(e) e.@name, Function(e) e.Value)
    End Function

End Class
