Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization

''' <summary>
''' [se] Die Localizer Klasse enthällt alle Informationen für die Übersetzungen. Es gibt entweder einen globalen LanguageKey und einen Fallback wenn ein Key nicht vorhanden ist.
''' </summary>
Public Class Localizer
    Inherits Dictionary(Of String, String)

    Private _languageID As Integer
    Private _provider As ITranslationProvider

    Public ReadOnly Property LanguageID As Integer
        Get
            Return _languageID
        End Get
    End Property

    Public Property LanguageName As String

    Public ReadOnly Property Provider As ITranslationProvider
        Get
            Return _provider
        End Get
    End Property


    ''' <summary>
    ''' [se] Trys to get a translation value. If no translation entry exists the defaultKey will be returned. If no values exists in the Localizer, however, the defaultKey will be added.
    ''' [de] Versucht einen Übersetzungen für einen key. Wenn kein Übersetzung existiert wird der default wert benutzt. Wenn kein Wert im Localizer ist wird der default wert als Übersetzung genutzt.
    ''' </summary>
    ''' <remarks>Es darf kein leerer string als defaultValue benutz werden. Wenn ein leerer Wert benutzt werden soll muss stattdessen Nothing benutzt werden.</remarks>
    Default Public Overloads ReadOnly Property Item(ByVal key As String, ByVal defaultValue As String) As String
        Get
            ' A stored key always wins, and defaultValue is ignored then. A missing key with a
            ' non-Nothing default stores that default, so later lookups return it even without a
            ' default. An empty string also counts as a default and gets stored.
            If ContainsKey(key) Then
                Return MyBase.Item(key)
            ElseIf Not defaultValue Is Nothing Then
                MyBase.Item(key) = defaultValue
                Return defaultValue
            Else
                ' Reached only for a missing key with a Nothing default, so Dictionary.Item throws
                ' KeyNotFoundException here.
                Return MyBase.Item(key)
            End If
        End Get
    End Property

    Sub New(Optional ByVal provider As ITranslationProvider = Nothing)
        ' The shared defaults are copied at construction, so a later SetDefaults call does not
        ' change existing instances.
        _languageID = _defLanguageID
        Me.LanguageName = _defLanguageName
        _provider = If(provider Is Nothing, _defProvider, provider)
    End Sub

    Sub New(ByVal languageID As Integer, ByVal languageName As String, Optional ByVal provider As ITranslationProvider = Nothing)
        _languageID = languageID
        Me.LanguageName = languageName
        _provider = If(provider Is Nothing, _defProvider, provider)
    End Sub

    Public Sub AddKey(ByVal key As String, Optional ByVal defaultIfNotExists As String = Nothing)
        If Not ContainsKey(key) Then
            ' Without a default, the key itself becomes the text, so an untranslated key shows its
            ' own name. Existing values are never overwritten.
            Me(key) = If(defaultIfNotExists Is Nothing, key, defaultIfNotExists)
        End If
    End Sub

    Public Sub RemoveKey(ByVal key As String)
        MyBase.Remove(key)
    End Sub

    ''' <summary>
    ''' Translations come only for keys already present, so AddKey or the indexer with a default
    ''' must run first. Loaded values overwrite the defaults.
    ''' </summary>
    Public Sub LoadTranslations()

        'Es muss mindestens ein ITranslationProvider und das Language mit unique Key geben
        If _provider Is Nothing Or _languageID = 0 Then Return

        Dim translations = _provider.LoadTranslations(_languageID, Keys.ToArray)

        For Each item As Object In translations
            MyBase.Item(item.Key) = item.Value
        Next
    End Sub

    Public Sub LoadTranslationKeys(ParamArray keys As String())

        'Es muss mindestens ein ITranslationProvider und das Language mit unique Key geben
        If _provider Is Nothing Or _languageID = 0 Then Return

        Dim translations = _provider.LoadTranslations(_languageID, keys)

        For Each item As Object In translations
            MyBase.Item(item.Key) = item.Value
        Next
    End Sub


    Public Sub LoadAllTranslationsWithBaseKey(ByVal baseKey As String)

        'Es muss mindestens ein ITranslationProvider und das Language mit unique Key geben
        If _provider Is Nothing Or _languageID = 0 Then Return

        ' The wildcard is appended so the provider can return every key that starts with baseKey.
        ' For example, "App.MainForm." becomes "App.MainForm.%".
        Dim translations = _provider.LoadTranslationsByFilter(_languageID, baseKey & "%")

        For Each item As Object In translations
            MyBase.Item(item.Key) = item.Value
        Next
    End Sub

    ''' <summary>
    ''' This writes only through the provider. The value held in this dictionary stays unchanged
    ''' until translations are loaded again.
    ''' </summary>
    Public Sub UpdateTranslation(ByVal key As String, ByVal newValue As String)
        If Me._provider Is Nothing Then Throw New InvalidOperationException("There is no translation provider configured. Either define provider in constructure or use Localizer.SetDefaults.")

        If Me._languageID <> 0 Then Me._provider.UpdateTranslation(Me._languageID, key, newValue) Else Throw New InvalidOperationException("You did not define a valid language.")

    End Sub

#Region "static methodes"
    Private Shared _defLanguageID As Integer
    Public Shared ReadOnly Property DefaultLanguageID As Integer
        Get
            Return _defLanguageID
        End Get
    End Property

    Private Shared _defLanguageName As String
    Private Shared _defProvider As ITranslationProvider
    Public Shared ReadOnly Property DefaultProvider As ITranslationProvider
        Get
            Return _defProvider
        End Get
    End Property

    Public Shared Sub SetDefaults(ByVal languageID As Integer, ByVal languageName As String, ByVal provider As ITranslationProvider)
        _defLanguageID = languageID
        _defLanguageName = languageName
        _defProvider = provider
    End Sub

    Public Shared Function GetValue(ByVal key As String, Optional ByVal defaultIfNotExists As String = Nothing) As String
        Return GetValueWithLanguage(key, _defLanguageID, defaultIfNotExists)
    End Function

    Public Shared Function GetValueWithLanguage(ByVal key As String, ByVal languageID As Integer, Optional ByVal defaultIfNotExists As String = Nothing) As String
        ' A new instance is built per call, with the default provider and no caching, so each call
        ' goes back to the provider.
        Dim localizer As New Localizer(languageID, Nothing)
        localizer.AddKey(key, defaultIfNotExists)
        localizer.LoadTranslations()

        ' If nothing is loaded and no default is given, this returns the key itself, because
        ' AddKey seeded it.
        Return localizer(key)
    End Function

    ''' <summary>
    ''' Mergt mehrere Localizer in eine
    ''' </summary>
    ''' <param name="localizers">Alle Localizer zu einer zusammenfügen</param>
    ''' <returns>Gemergter Localizer</returns>
    Public Shared Function Merge(ParamArray localizers As Localizer()) As Localizer
        ' Merge needs at least one localizer, because the first one supplies the language, name
        ' and provider of the result.
        If localizers.Length = 0 Then Throw New ArgumentNullException("You have to provide at least one Localizer for merging")

        Dim langID = localizers(0).LanguageID
        If localizers.Any(Function(n) n.LanguageID <> langID) Then Throw New InvalidOperationException("You may not merge Localizer with different languages")

        Dim merged As New Localizer(localizers(0).LanguageID, localizers(0).LanguageName, localizers(0).Provider)

        ' Later localizers overwrite earlier ones for a key that appears in both.
        For Each source In localizers
            For Each key In source.Keys
                merged(key) = source(key)
            Next
        Next

        Return merged
    End Function

#End Region
End Class


''' <summary>
''' Wird auf jedes Control gesetzt und updatet das Localizer Model für 
''' </summary>
<Designer(GetType(LocalizerComponentDesigner)), _
Description("When added to user control or form it will replace the standard ComponentResourceManager with DbComponentResourceManager"), _
System.ComponentModel.Design.Serialization.DesignerSerializer(GetType(LocalizerComponentSerializer), GetType(CodeDomSerializer))> _
Public NotInheritable Class LocalizerComponent
    Inherits Component

    Private _resourceManager As LocalizerComponentResourceManager
    Private _owner As Component
    Private _type As Type
    Private _additionalTranslations As New AdditionalLocalizerEntryCollection(Me)

    <Browsable(False), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Localizer As Localizer
        Get
            Return _resourceManager.Localizer
        End Get
    End Property

    ''' <summary>
    ''' Indem das Control in allen statements im InitializeComponentsMethode ersetzt wird, muss das Control hier übergeben werden um bei Änderungen auch richtig reagieren zu können
    ''' </summary>
    ''' <param name="owner">Das Control in dessen Kontext der Resource Manager arbeiten soll.</param>
    Public Sub OverrideResourceManager(type As Type, owner As Component, ByRef resourceManager As System.ComponentModel.ComponentResourceManager)
        ' At design time the caller's resource manager is left untouched, so the designer keeps
        ' using its standard one.
        If DesignMode Then Return

        _owner = owner
        _type = type
        ' Localizer and GetResourceManagerLocalizer read this field, so they need this method to
        ' have run first.
        _resourceManager = New LocalizerComponentResourceManager(type)
        _resourceManager.LoadTranslations()
        ' Through ByRef this replaces the caller's variable, so the rest of the form's
        ' initialization reads the translated texts.
        resourceManager = _resourceManager
    End Sub

    Public Sub AssignAdditionalLocalizerVariable(key As String, defaultValue As String, ByRef variable As String)
        ' The key is prefixed with the owner's full type name. For example, owner "App.MainForm"
        ' and key "Message1" give "App.MainForm.Message1".
        variable = Me.Localizer(_owner.GetType.FullName & "." & key, defaultValue)

    End Sub
    Public Function GetResourceManagerLocalizer() As Localizer
        Return _resourceManager.Localizer
    End Function

    Public Sub ShowTranslationManagerWindow(recurseControls As Boolean)
        Dim localizers As New List(Of Localizer)

        ' Recursion applies only when the owner is a Control. Otherwise only this component's own
        ' localizer is shown.
        If recurseControls AndAlso TypeOf _owner Is Control Then
            CollectLocalizerInControls(DirectCast(_owner, Control), True, localizers)
        Else
            localizers.Add(Me._resourceManager.Localizer)
        End If

        ' Merge throws on an empty array, so the method returns early when no localizer was found.
        If localizers.Count = 0 Then Return

        ' Merge throws InvalidOperationException if the collected localizers have different
        ' language IDs.
        Dim dlg As New dlgTranslationManagement(_type.FullName, Localizer.Merge(localizers.ToArray))
        dlg.ShowDialog()
    End Sub

    Public Shared Sub ShowTranslationManagerWindow(ctrl As Control, recurseControls As Boolean)
        Dim localizers As New List(Of Localizer)
        CollectLocalizerInControls(ctrl, recurseControls, localizers)

        If localizers.Count = 0 Then Return

        Dim dlg As New dlgTranslationManagement(ctrl.GetType.FullName, Localizer.Merge(localizers.ToArray))
        dlg.ShowDialog()
    End Sub

    Private Shared Sub CollectLocalizerInControls(ctrl As Control, recurseControls As Boolean, allLocalizer As List(Of Localizer))
        ' Only fields declared with exactly the type LocalizerComponent are found, including
        ' private ones.
        For Each localizerComponent As LocalizerComponent In From field In ctrl.GetType.GetFields(System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
                                     Where field.FieldType Is GetType(LocalizerComponent)
                                     Select field.GetValue(ctrl)
            ' Localizer does not override Equals, so this check is by reference. It stops a
            ' localizer that is reachable from several controls from being merged twice.
            If Not allLocalizer.Contains(localizerComponent.Localizer) Then allLocalizer.Add(localizerComponent.Localizer)

        Next

        If recurseControls Then
            For Each child As Control In ctrl.Controls
                CollectLocalizerInControls(child, recurseControls, allLocalizer)
            Next
        End If

    End Sub

    <Description("Additional translations")>
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Content)>
    Public ReadOnly Property AdditionalTranslations As AdditionalLocalizerEntryCollection
        Get
            Return _additionalTranslations
        End Get
    End Property

    <ListBindable(False)>
    Public Class AdditionalLocalizerEntryCollection
        Inherits CollectionBase

        Private _localizerComponent As LocalizerComponent

        Public Sub New(localizerComponent As LocalizerComponent)
            _localizerComponent = localizerComponent
        End Sub
        '   Provides indexed access to individual entries. 

        <Description("Provides indexed access to individual entries.")>
        Default Public ReadOnly Property Item(ByVal index As Integer) As AdditionalLocalizerEntry
            Get
                Return CType(List(index), AdditionalLocalizerEntry)
            End Get
        End Property

        Public Overridable Sub AddRange(entries() As AdditionalLocalizerEntry)

            For Each entry In entries
                List.Add(entry)
            Next

        End Sub


        '   Inserts an entry into this collection at a specified index. 

        Public Sub Insert(ByVal index As Integer, ByVal entry As AdditionalLocalizerEntry)
            If entry.Name Is Nothing Then
                entry.Name = GetNextKey()
            End If

            List.Insert(index, entry)
        End Sub

        '   Inserts a new entry into this collection at a specified index. 
        Public Overridable Function Insert(ByVal index As Integer) As AdditionalLocalizerEntry
            ' A negative index is clamped to 0, and an index at or past the end appends.
            If index < 0 Then
                index = 0
            End If

            If index >= Count Then
                Return Add()
            End If

            Dim newEntry As New AdditionalLocalizerEntry
            If newEntry.Name Is Nothing Then
                newEntry.Name = GetNextKey()
            End If
            List.Insert(index, newEntry)
            Return newEntry
        End Function

        '   Adds an entry to this collection.
        Public Overridable Function Add(ByVal entry As AdditionalLocalizerEntry) As Integer
            If entry.Name Is Nothing Then
                entry.Name = GetNextKey()
            End If

            Return List.Add(entry)
        End Function

        '   Adds a new entry to this collection. 
        Public Overridable Function Add() As AdditionalLocalizerEntry
            Dim newEntry As New AdditionalLocalizerEntry
            If newEntry.Name Is Nothing Then
                newEntry.Name = GetNextKey()
            End If

            List.Add(newEntry)
            Return newEntry
        End Function


        '   Removes an entry from this collection.
        Public Overridable Sub Remove(ByVal entry As AdditionalLocalizerEntry)
            ' Removing an entry that is not present is silently ignored, because CollectionBase
            ' would throw ArgumentException for it.
            If List.Contains(entry) Then
                List.Remove(entry)
            End If

        End Sub

        '   Determines whether a specified entry is in this collection.
        Public Overridable Function Contains(ByVal entry As AdditionalLocalizerEntry) As Boolean
            Return List.Contains(entry)
        End Function

        '   Acquires the index of a specified entry within this collection. 

        Public Overridable Function IndexOf(ByVal entry As AdditionalLocalizerEntry) As Integer
            Return List.IndexOf(entry)
        End Function


        ''' <summary>
        ''' Entries are named here whatever path adds or replaces them, including AddRange and
        ''' designer deserialization.
        ''' </summary>
        Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
            Dim newEntry As AdditionalLocalizerEntry
            newEntry = CType(value, AdditionalLocalizerEntry)
            If newEntry.Name Is Nothing Then
                newEntry.Name = GetNextKey()
            End If
            MyBase.OnInsert(index, value)
        End Sub


        Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
            Dim newEntry As AdditionalLocalizerEntry
            newEntry = CType(newValue, AdditionalLocalizerEntry)
            If newEntry.Name Is Nothing Then
                newEntry.Name = GetNextKey()
            End If

            MyBase.OnSet(index, oldValue, newValue)
        End Sub

        ''' <summary>
        ''' This returns the lowest unused "MessageN", starting at 1. For example, if Message1 and
        ''' Message3 exist, it returns Message2.
        ''' </summary>
        Private Function GetNextKey() As String
            Dim prefix As String = "Message"
            Dim i As Integer = 1
            While Me.OfType(Of AdditionalLocalizerEntry).Any(Function(entry) entry.Name = prefix & i)
                i += 1
            End While
            Return prefix & i
        End Function
    End Class
End Class

<TypeConverterAttribute(GetType(ExpandableObjectConverter)),
DesignTimeVisible(False),
ToolboxItem(False)>
Public Class AdditionalLocalizerEntry
    Implements IComponent

    Private _name As String

    <Browsable(False),
    DefaultValue("")>
    Public Overridable Property Name() As String
        Get
            If Site IsNot Nothing Then
                ' Sync _name with any Site.Name
                ' Such as handling an Undo operation
                _name = Site.Name
            End If
            Return _name
        End Get
        Set(ByVal value As String)
            ' The field starts as Nothing, so a new entry gets its "MessageN" name from the
            ' collection; Nothing assigned later is stored as an empty string.
            If value Is Nothing Then
                value = String.Empty
            End If
            _name = value
            If Site IsNot Nothing Then
                Site.Name = _name
            End If
        End Set
    End Property

    <Description("Default value which can be translated"), Editor(GetType(System.ComponentModel.Design.MultilineStringEditor), GetType(System.Drawing.Design.UITypeEditor)), Localizable(True)>
    Public Property Value As String

#Region "IComponent"
    Public Event Disposed As EventHandler Implements IComponent.Disposed

    Public Property Site As System.ComponentModel.ISite Implements IComponent.Site

    ''' <summary>
    ''' Dispose only raises Disposed so that a designer host can drop the entry. It releases nothing
    ''' else.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RaiseEvent Disposed(Me, EventArgs.Empty)
    End Sub
#End Region
End Class
