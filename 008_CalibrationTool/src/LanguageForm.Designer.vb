<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LanguageForm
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
        Me.cbx_Language = New System.Windows.Forms.ComboBox()
        Me.but_Cancel = New System.Windows.Forms.Button()
        Me.but_OK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cbx_Language
        '
        Me.cbx_Language.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbx_Language.FormattingEnabled = True
        Me.cbx_Language.Location = New System.Drawing.Point(12, 12)
        Me.cbx_Language.Name = "cbx_Language"
        Me.cbx_Language.Size = New System.Drawing.Size(142, 21)
        Me.cbx_Language.TabIndex = 0
        '
        'but_Cancel
        '
        Me.but_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.but_Cancel.Location = New System.Drawing.Point(12, 47)
        Me.but_Cancel.Name = "but_Cancel"
        Me.but_Cancel.Size = New System.Drawing.Size(68, 28)
        Me.but_Cancel.TabIndex = 1
        Me.but_Cancel.Tag = "_Cancel"
        Me.but_Cancel.Text = "_Cancel"
        Me.but_Cancel.UseVisualStyleBackColor = True
        '
        'but_OK
        '
        Me.but_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.but_OK.Location = New System.Drawing.Point(86, 47)
        Me.but_OK.Name = "but_OK"
        Me.but_OK.Size = New System.Drawing.Size(68, 28)
        Me.but_OK.TabIndex = 2
        Me.but_OK.Tag = "_OK"
        Me.but_OK.Text = "_OK"
        Me.but_OK.UseVisualStyleBackColor = True
        '
        'LanguageForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(168, 86)
        Me.Controls.Add(Me.but_OK)
        Me.Controls.Add(Me.but_Cancel)
        Me.Controls.Add(Me.cbx_Language)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LanguageForm"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Tag = "_Language"
        Me.Text = "_Language"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cbx_Language As System.Windows.Forms.ComboBox
    Friend WithEvents but_Cancel As System.Windows.Forms.Button
    Friend WithEvents but_OK As System.Windows.Forms.Button

End Class
