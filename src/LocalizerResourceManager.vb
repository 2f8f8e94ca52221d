Imports System.Reflection
Imports System.Resources
Imports System.Globalization
Imports System.ComponentModel

''' <summary>
''' ResourceManager that wraps each culture's resource set in a LocalizerResourceSet. Lookups then
''' go through the translation store, using keys prefixed with the base name.
''' </summary>
Public Class LocalizerResourceManager
    Inherits ResourceManager

    Dim _loadingBaseResourceSet As Integer
    Dim _baseName As String
    Dim _resourceSets As New Dictionary(Of String, ResourceSet)
    Dim _localizer As Localizer

    Public ReadOnly Property Localizer() As Localizer
        Get
            Return _localizer
        End Get
    End Property

    Public Sub New(ByVal type As Type)
        MyBase.New(type)
        _baseName = type.FullName
    End Sub

    Public Sub New(ByVal baseName As String, ByVal assembly As Assembly)
        MyBase.New(baseName, assembly)
        _baseName = baseName
    End Sub

    Public Sub LoadTranslations()
        ' Translations are loaded once per instance, on first use. Only keys starting with the
        ' base name plus "." are loaded, e.g. "ZENTATOR.App.Form1." for base name
        ' "ZENTATOR.App.Form1".
        If _localizer Is Nothing Then
            _localizer = New Localizer()
            _localizer.LoadAllTranslationsWithBaseKey(_baseName & ".")
        End If
    End Sub

    Protected Overrides Function InternalGetResourceSet(ByVal culture As CultureInfo, ByVal createIfNotExists As Boolean, ByVal tryParents As Boolean) As ResourceSet
        LoadTranslations()

        ' Make sure we only do this once for each ResourceManager,
        ' so if the entry assembly has some different settings... oh well

        If _resourceSets.ContainsKey(culture.Name) Then Return _resourceSets.Item(culture.Name)
        ' The base set supplies the untranslated values that seed new keys in the store.
        Dim rs As ResourceSet = MyBase.InternalGetResourceSet(culture, createIfNotExists, tryParents)
        If rs Is Nothing Then Return Nothing

        ' Now create a new LocalizerResourceSet
        Dim localizerSet As LocalizerResourceSet = New LocalizerResourceSet(_localizer, _baseName, rs)
        ' After this, repeated lookups for the same culture name return the same wrapper and do
        ' not query the base manager again.
        _resourceSets.Add(culture.Name, localizerSet)
        Return localizerSet
    End Function

End Class

''' <summary>
''' Same wrapping as LocalizerResourceManager, for ComponentResourceManager. The key prefix is the
''' full name of the type passed in.
''' </summary>
Public Class LocalizerComponentResourceManager
    Inherits ComponentResourceManager

    Dim _type As Type
    Dim _loadingBaseResourceSet As Integer
    Dim _resourceSets As New Dictionary(Of String, ResourceSet)
    Dim _localizer As Localizer

    Public ReadOnly Property Localizer() As Localizer
        Get
            Return _localizer
        End Get
    End Property

    Public Sub New(ByVal type As Type)
        MyBase.New(type)
        _type = type
    End Sub

    Public Sub LoadTranslations()
        If _localizer Is Nothing Then
            _localizer = New Localizer()
            ' The prefix must match the one passed to LocalizerResourceSet below, or loaded
            ' translations would never be found.
            _localizer.LoadAllTranslationsWithBaseKey(_type.FullName & ".")
        End If
    End Sub

    Protected Overrides Function InternalGetResourceSet(ByVal culture As CultureInfo, ByVal createIfNotExists As Boolean, ByVal tryParents As Boolean) As ResourceSet
        LoadTranslations()

        ' Make sure we only do this once for each ResourceManager,
        ' so if the entry assembly has some different settings... oh well

        If _resourceSets.ContainsKey(culture.Name) Then Return _resourceSets.Item(culture.Name)
        Dim rs As ResourceSet = MyBase.InternalGetResourceSet(culture, createIfNotExists, tryParents)
        If rs Is Nothing Then Return Nothing

        ' Now create a new LocalizerResourceSet
        Dim localizerSet As LocalizerResourceSet = New LocalizerResourceSet(_localizer, _type.FullName, rs)
        _resourceSets.Add(culture.Name, localizerSet)
        Return localizerSet
    End Function

End Class
