Imports System.Data.SqlServerCe

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LocalizerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own freshly seeded .sdf
    ''' file, and updates made by one test never reach another.
    ''' </summary>
    Private ReadOnly _connectionString As String = NewSdf()
    Private ReadOnly _provider As New SqlCeTranslationProvider(_connectionString)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This clears the static defaults that StaticLookupFallsBackToDefaultThenKey sets. That
        ' state is shared across the assembly, which is why parallel test runs are disabled at the
        ' top of the file.
        Localizer.SetDefaults(0, Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub IndexerStoresDefaultsAndNeverOverwrites()
        Dim l As New Localizer(1, "en")
        ' On first use, the indexer with a default adds the key with that value.
        Assert.Equal("d", l("a", "d"))
        ' A second default for a key that already exists is ignored, and so is the value given to
        ' AddKey.
        Assert.Equal("d", l("a", "other"))
        l.AddKey("a", "x")
        l.AddKey("b")
        Assert.Equal("d", l("a"))
        Assert.Equal("b", l("b"))
        ' When the default is Nothing, an unknown key throws instead of being added.
        Assert.Throws(Of KeyNotFoundException)(Function() l("c", Nothing))
        l.RemoveKey("a")
        Assert.False(l.ContainsKey("a"))
    End Sub

    <Fact>
    Public Sub LoadReplacesDefaultsFromTheStore()
        Dim l As New Localizer(1, "en", _provider)
        l.AddKey("F.a", "default")
        l.AddKey("missing", "default")
        ' Only keys found in the store take the store's text, so "missing" keeps its default.
        l.LoadTranslations()
        Assert.Equal("A1", l("F.a"))
        Assert.Equal("default", l("missing"))

        ' Loading a key the localizer does not hold yet adds it.
        l.LoadTranslationKeys("F.b")
        Assert.Equal("B1", l("F.b"))

        Dim byBaseKey As New Localizer(1, "en", _provider)
        ' Base key "F." matches F.a and F.b from the seed, but not G.c.
        byBaseKey.LoadAllTranslationsWithBaseKey("F.")
        Assert.Equal({"F.a", "F.b"}, byBaseKey.Keys.OrderBy(Function(k) k))
    End Sub

    <Fact>
    Public Sub NothingLoadsWithoutProviderOrLanguage()
        ' Language ID 0 makes every load do nothing, even when a provider is set.
        Dim noLanguage As New Localizer(0, "none", _provider)
        noLanguage.LoadAllTranslationsWithBaseKey("F.")
        noLanguage.LoadTranslationKeys("F.a")
        Assert.Empty(noLanguage)

        Dim noProvider As New Localizer(1, "en")
        noProvider.AddKey("F.a", "default")
        noProvider.LoadTranslations()
        Assert.Equal("default", noProvider("F.a"))
    End Sub

    <Fact>
    Public Sub UpdateWritesThroughTheProvider()
        Dim l As New Localizer(1, "en", _provider)
        l.AddKey("F.a")
        l.UpdateTranslation("F.a", "A-new")
        ' The update goes only to the store; the in-memory value stays the key, which AddKey used
        ' as its default.
        Assert.Equal("F.a", l("F.a"))
        Assert.Equal("A-new", _provider.LoadTranslations(1, "F.a")("F.a"))

        Assert.Throws(Of InvalidOperationException)(Sub() Call New Localizer(1, "en").UpdateTranslation("F.a", "x"))
        ' Updating needs both a provider and a nonzero language ID.
        Assert.Throws(Of InvalidOperationException)(Sub() Call New Localizer(0, "none", _provider).UpdateTranslation("F.a", "x"))
    End Sub

    <Fact>
    Public Sub StaticLookupFallsBackToDefaultThenKey()
        Localizer.SetDefaults(1, "en", _provider)
        Assert.Equal("A1", Localizer.GetValue("F.a", "default"))
        Assert.Equal("default", Localizer.GetValue("missing", "default"))
        ' Lookup order is the store text, then the default, then the key itself.
        Assert.Equal("missing", Localizer.GetValue("missing"))
        Assert.Equal("A2", Localizer.GetValueWithLanguage("F.a", 2))
    End Sub

    <Fact>
    Public Sub MergeLetsLaterLocalizersWin()
        Dim first As New Localizer(1, "en", _provider) From {{"a", "1"}, {"b", "1"}}
        Dim second As New Localizer(1, "en") From {{"b", "2"}}
        ' For keys present in both, the later localizer's value wins, and the provider comes from
        ' the localizer that has one.
        Dim merged = Localizer.Merge(first, second)
        Assert.Equal("1", merged("a"))
        Assert.Equal("2", merged("b"))
        Assert.Same(_provider, merged.Provider)

        Assert.Throws(Of ArgumentNullException)(Function() Localizer.Merge())
        ' Merging localizers of different languages throws.
        Assert.Throws(Of InvalidOperationException)(Function() Localizer.Merge(first, New Localizer(2, "de")))
    End Sub

    <Fact>
    Public Sub SqlCeProviderWithBothConstructors()
        CheckProvider(_provider, Function() New SqlCeConnection(_connectionString))
        Dim other = NewSdf()
        ' The second constructor names the table and columns that the schema file creates.
        CheckProvider(New SqlCeTranslationProvider(other, "Translations", "Key", "Text", "LanguageID", "UserDefined"), Function() New SqlCeConnection(other))
    End Sub

End Class
