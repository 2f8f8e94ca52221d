Public Class Form1

    Private _hint As String

    Public Sub New()
        InitializeComponent()
        _NlsComponent.AssignAdditionalLocalizerVariable("Hint", "Edit a text, press Ok and start again to see it.", _hint)
        lblHint.Text = _hint
    End Sub

    ' Mono under X11 draws no system menu, so this button opens what the "&NLS&" item would.
    Private Sub btnTranslate_Click(sender As Object, e As EventArgs) Handles btnTranslate.Click
        _NlsComponent.ShowTranslationManagerWindow(True)
    End Sub

End Class
