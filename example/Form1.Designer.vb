<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits ZENTATOR.Localizer.FormTranslatable

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me._NlsComponent = New ZENTATOR.Localizer.LocalizerComponent()
        Me.lblGreeting = New System.Windows.Forms.Label()
        Me.lblHint = New System.Windows.Forms.Label()
        Me.btnTranslate = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        '_NlsComponent
        '
        Me._NlsComponent.OverrideResourceManager(GetType(Form1), Me, resources)
        '
        'lblGreeting
        '
        resources.ApplyResources(Me.lblGreeting, "lblGreeting")
        Me.lblGreeting.Name = "lblGreeting"
        '
        'lblHint
        '
        resources.ApplyResources(Me.lblHint, "lblHint")
        Me.lblHint.Name = "lblHint"
        '
        'btnTranslate
        '
        resources.ApplyResources(Me.btnTranslate, "btnTranslate")
        Me.btnTranslate.Name = "btnTranslate"
        Me.btnTranslate.UseVisualStyleBackColor = True
        '
        'Form1
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnTranslate)
        Me.Controls.Add(Me.lblHint)
        Me.Controls.Add(Me.lblGreeting)
        Me.Name = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents _NlsComponent As ZENTATOR.Localizer.LocalizerComponent
    Friend WithEvents lblGreeting As System.Windows.Forms.Label
    Friend WithEvents lblHint As System.Windows.Forms.Label
    Friend WithEvents btnTranslate As System.Windows.Forms.Button
End Class
