<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlgTranslationManagement
    Inherits System.Windows.Forms.Form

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
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.grdNls = New System.Windows.Forms.DataGridView()
        Me.colNlsKey = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNlsValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLanguageID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLanguageName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.grdNls, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(707, 525)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(626, 525)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 0
        Me.btnOk.Text = "&Ok"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'grdNls
        '
        Me.grdNls.AllowUserToAddRows = False
        Me.grdNls.AllowUserToDeleteRows = False
        Me.grdNls.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdNls.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.grdNls.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdNls.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colNlsKey, Me.colNlsValue, Me.colLanguageID, Me.colLanguageName})
        Me.grdNls.Location = New System.Drawing.Point(12, 12)
        Me.grdNls.Name = "grdNls"
        Me.grdNls.Size = New System.Drawing.Size(770, 507)
        Me.grdNls.TabIndex = 1
        '
        'colNlsKey
        '
        Me.colNlsKey.DataPropertyName = "NlsKey"
        Me.colNlsKey.HeaderText = "NLS Key"
        Me.colNlsKey.Name = "colNlsKey"
        Me.colNlsKey.ReadOnly = True
        '
        'colNlsValue
        '
        Me.colNlsValue.DataPropertyName = "NlsText"
        Me.colNlsValue.FillWeight = 150.0!
        Me.colNlsValue.HeaderText = "NLS Text"
        Me.colNlsValue.Name = "colNlsValue"
        '
        'colLanguageID
        '
        Me.colLanguageID.DataPropertyName = "LanguageID"
        Me.colLanguageID.HeaderText = "Language"
        Me.colLanguageID.Name = "colLanguageID"
        Me.colLanguageID.ReadOnly = True
        '
        'colLanguageName
        '
        Me.colLanguageName.DataPropertyName = "LanguageName"
        Me.colLanguageName.HeaderText = "Language"
        Me.colLanguageName.Name = "colLanguageName"
        Me.colLanguageName.ReadOnly = True
        '
        'dlgNlsManagement
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(794, 560)
        Me.Controls.Add(Me.grdNls)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.Name = "dlgNlsManagement"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "Manage translations"
        CType(Me.grdNls, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents grdNls As System.Windows.Forms.DataGridView
    Friend WithEvents colNlsKey As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colNlsValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLanguageID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLanguageName As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
