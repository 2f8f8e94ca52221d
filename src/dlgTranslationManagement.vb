' A dialog for editing a Localizer's key/text pairs in a grid and saving only the edited ones.
' OnLoad copies each pair into NlsEntry rows bound to grdNls. Each edit marks its row as changed,
' OK pushes the changed rows through UpdateTranslation, and Cancel asks for confirmation when any
' row is changed.
Imports System.Windows.Forms
Public Class dlgTranslationManagement

    Private Class NlsEntry

        Public Property Changed As Boolean
        Public Property NlsKey As String
        Public Property NlsText As String
            Get
                Return _nlsText
            End Get
            Set(value As String)
                ' Only a differing value sets Changed, and nothing here clears it except OK.
                ' Changing "Yes" to "Ja" and back to "Yes" still leaves the row marked.
                If _nlsText <> value Then
                    Changed = True
                End If
                _nlsText = value
            End Set
        End Property
        Private _nlsText As String
        Public Property LanguageName As String
        Public Property LanguageID As Integer
    End Class
    Dim _nls As Localizer
    Dim _entries As List(Of NlsEntry) = New List(Of NlsEntry)
    Public Sub New(contextCaption As String, nls As Localizer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _nls = nls
        Me.Text = Me.Text + contextCaption
        ' Making btnCancel the CancelButton gave it the DialogResult Cancel, which closes the dialog
        ' on every click; btnCancel_Click decides that itself.
        btnCancel.DialogResult = Windows.Forms.DialogResult.None
    End Sub

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)
        If _nls Is Nothing Then
            Return
        End If

        For Each pair In _nls
            ' The With block sets NlsText first, which flips Changed to True because the value
            ' differs from Nothing. The later .Changed = False resets it, so this order must be
            ' kept.
            _entries.Add(New NlsEntry() With {.NlsKey = pair.Key, .NlsText = pair.Value, .LanguageID = _nls.LanguageID, .LanguageName = _nls.LanguageName, .Changed = False})
        Next
        ' When the language has a name, the name column shows; otherwise the numeric ID column
        ' shows in its place.
        colLanguageName.Visible = Not String.IsNullOrEmpty(_nls.LanguageName)
        colLanguageID.Visible = String.IsNullOrEmpty(_nls.LanguageName)
        ' The grid binds to the same list objects, so cell edits go through the NlsText setter.
        grdNls.DataSource = _entries

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        If _entries.Any(Function(entry) entry.Changed) Then
            If MessageBox.Show("You have made modifications. Are you sure you wish to exit without saving?", Me.Text, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                Return
            End If
        End If
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click

        For Each entry In _entries.Where(Function(item) item.Changed)
            _nls.UpdateTranslation(entry.NlsKey, entry.NlsText)
            ' Clearing the flag after each save means a second OK would not resend the same entry.
            entry.Changed = False
        Next
        MessageBox.Show("Changes have been saved", Me.Text, MessageBoxButtons.OK)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
