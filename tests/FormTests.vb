Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports Example

''' <summary>A child control that holds its own LocalizerComponent, as a designed user control does.</summary>
Public Class ChildPanel
    Inherits UserControl

    Private ReadOnly _nlsComponent As New LocalizerComponent

    Public Sub New()
        Dim resources As New ComponentResourceManager(GetType(ChildPanel))
        _nlsComponent.OverrideResourceManager(GetType(ChildPanel), Me, resources)
    End Sub

End Class

Public Class FormTests
    Implements IDisposable

    Private ReadOnly _connectionString As String = NewSdf()
    Private ReadOnly _provider As New SqlCeTranslationProvider(_connectionString)

    Public Sub New()
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        Execute(New SqlCeConnection(_connectionString), "INSERT INTO [Translations]([Key], [Text], [LanguageID]) VALUES " &
                "('Example.Form1.lblGreeting.Text', 'Hallo', 1), ('Example.Form1.Hint', 'Hinweis', 1), " &
                "('ZENTATOR.Localizer.Tests.Strings.Greeting', 'Hallo', 1), ('ZENTATOR.Localizer.Tests.ChildPanel.Title', 'Kind', 1)")
        Localizer.SetDefaults(1, "Deutsch", _provider)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Localizer.SetDefaults(0, Nothing, Nothing)
        FormTranslatable.DisableNlsTranslationMenu = False
    End Sub

    <Fact>
    Public Sub ResourceManagerTranslatesStrings()
        Dim resources As New LocalizerResourceManager("ZENTATOR.Localizer.Tests.Strings", GetType(FormTests).Assembly)
        Assert.Equal("Hallo", resources.GetString("Greeting"))
        Assert.Equal("Goodbye", resources.GetString("Farewell"))
        Assert.Equal(3, resources.GetObject("Count"))
        Assert.Equal("Goodbye", resources.Localizer("ZENTATOR.Localizer.Tests.Strings.Farewell"))
        Assert.False(resources.Localizer.ContainsKey("ZENTATOR.Localizer.Tests.Strings.Count"))

        Dim french As New CultureInfo("fr")
        Assert.Null(resources.GetResourceSet(french, True, False))
        Dim values As New Dictionary(Of Object, Object)
        Dim entry = resources.GetResourceSet(french, True, True).GetEnumerator()
        While entry.MoveNext() : values(entry.Key) = entry.Value : End While
        Assert.Equal("Hallo", values("Greeting"))
    End Sub

    <Fact>
    Public Sub FormShowsStoredTranslations()
        Using form As New Form1
            Assert.Equal("Hallo", form.lblGreeting.Text)
            Assert.Equal("Translations...", form.btnTranslate.Text)
            Assert.Equal("Translations...", form._NlsComponent.Localizer("Example.Form1.btnTranslate.Text"))
            Assert.False(form._NlsComponent.Localizer.ContainsKey("Example.Form1.btnTranslate.Location"))

            Dim french As New CultureInfo("fr")
            Dim resources As ComponentResourceManager = Nothing
            form._NlsComponent.OverrideResourceManager(GetType(Form1), form, resources)
            Assert.Null(resources.GetResourceSet(french, True, False))
            Dim label As New Label
            resources.ApplyResources(label, "lblGreeting", french)
            Assert.Equal("Hallo", label.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AdditionalMessages()
        Using form As New Form1
            Assert.Equal("Hinweis", form.lblHint.Text)
            Dim text As String = Nothing
            form._NlsComponent.AssignAdditionalLocalizerVariable("Missing", "default", text)
            Assert.Equal("default", text)

            Dim entries = form._NlsComponent.AdditionalTranslations
            Dim first = entries.Add()
            entries.Add()
            entries.Add(New AdditionalLocalizerEntry With {.Name = "Custom"})
            entries.Remove(first)
            entries.Remove(first)
            entries.Insert(0)
            entries.Insert(0, New AdditionalLocalizerEntry)
            Assert.Equal({"Message3", "Message1", "Message2", "Custom"}, entries.Cast(Of AdditionalLocalizerEntry)().Select(Function(e) e.Name))
        End Using
    End Sub

    <Fact>
    Public Sub ManagerListsKeysOfFormAndChildren()
        Using form As New Form1
            form.Controls.Add(New ChildPanel)
            Dim listed As String() = Nothing
            Using New User(Sub(dialog) listed = User.Column(dialog, 0), Sub(dialog) dialog.Close())
                form._NlsComponent.ShowTranslationManagerWindow(True)
            End Using
            Assert.Contains("Example.Form1.btnTranslate.Text", listed)
            Assert.Contains("ZENTATOR.Localizer.Tests.ChildPanel.Title", listed)

            Using New User(Sub(dialog) listed = User.Column(dialog, 0), Sub(dialog) dialog.Close())
                LocalizerComponent.ShowTranslationManagerWindow(form, False)
            End Using
            Assert.Contains("Example.Form1.btnTranslate.Text", listed)
            Assert.DoesNotContain("ZENTATOR.Localizer.Tests.ChildPanel.Title", listed)
        End Using
    End Sub

    <Fact>
    Public Sub OkWritesOnlyChangedEntriesAndCancelAsksFirst()
        Dim texts As New Localizer(1, "Deutsch", _provider) From {{"K.changed", "old"}, {"K.same", "same"}}
        Dim saidSo As Boolean
        Using New User(Sub(dialog) User.Edit(dialog, 0, "new"),
                       Sub(dialog) User.Press(dialog, "Ok"),
                       Sub(box) saidSo = TypeOf box IsNot dlgTranslationManagement,
                       Sub(box) User.Press(box, "OK"))
            Assert.Equal(DialogResult.OK, New dlgTranslationManagement("", texts).ShowDialog())
        End Using
        Assert.True(saidSo)
        Assert.Equal({"K.changed"}, _provider.LoadTranslations(1, "K.changed", "K.same").Keys)
        Assert.Equal("new", _provider.LoadTranslations(1, "K.changed")("K.changed"))

        Dim stillOpen As Boolean
        Dim cancelled As New dlgTranslationManagement("", texts)
        Using New User(Sub(dialog) User.Edit(dialog, 1, "other"),
                       Sub(dialog) User.Press(dialog, "Cancel"),
                       Sub(box) User.Press(box, "No"),
                       Sub(any) stillOpen = cancelled.Visible,
                       Sub(any) User.Press(cancelled, "Cancel"),
                       Sub(box) User.Press(box, "Yes"))
            Assert.Equal(DialogResult.Cancel, cancelled.ShowDialog())
        End Using
        Assert.True(stillOpen)
        Assert.Equal({"K.changed"}, _provider.LoadTranslations(1, "K.changed", "K.same").Keys)
    End Sub

    <Fact>
    Public Sub SystemMenuCommandOpensTheManager()
        Dim wndProc = GetType(Form).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each setting In {"on", "EnableNlsTranslationMenu", "DisableNlsTranslationMenu"}
            Using form As New Form1 With {.EnableNlsTranslationMenu = setting <> "EnableNlsTranslationMenu"}
                FormTranslatable.DisableNlsTranslationMenu = setting = "DisableNlsTranslationMenu"
                Dim opened = False
                Using New User(Sub(dialog) opened = TypeOf dialog Is dlgTranslationManagement, Sub(dialog) dialog.Close())
                    wndProc.Invoke(form, {Message.Create(form.Handle, &H112, New IntPtr(1), IntPtr.Zero)})
                End Using
                Assert.Equal(setting = "on", opened)
            End Using
        Next
    End Sub

End Class
