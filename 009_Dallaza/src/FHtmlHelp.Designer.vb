<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FHtmlHelp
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
        Me.wbrHelp = New System.Windows.Forms.WebBrowser
        Me.btnOk = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'wbrHelp
        '
        Me.wbrHelp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.wbrHelp.Location = New System.Drawing.Point(12, 12)
        Me.wbrHelp.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbrHelp.Name = "wbrHelp"
        Me.wbrHelp.Size = New System.Drawing.Size(605, 361)
        Me.wbrHelp.TabIndex = 0
        '
        'btnOk
        '
        Me.btnOk.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnOk.Location = New System.Drawing.Point(267, 381)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(74, 26)
        Me.btnOk.TabIndex = 1
        Me.btnOk.Text = "Ok"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'FHtmlHelp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(629, 414)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.wbrHelp)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FHtmlHelp"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Help"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents wbrHelp As System.Windows.Forms.WebBrowser
    Friend WithEvents btnOk As System.Windows.Forms.Button
End Class
