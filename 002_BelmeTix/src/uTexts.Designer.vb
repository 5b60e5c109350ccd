<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UTexts
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.pnlTexts = New System.Windows.Forms.Panel
        Me.SuspendLayout()
        '
        'pnlTexts
        '
        Me.pnlTexts.AutoScroll = True
        Me.pnlTexts.AutoSize = True
        Me.pnlTexts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTexts.Location = New System.Drawing.Point(0, 0)
        Me.pnlTexts.Name = "pnlTexts"
        Me.pnlTexts.Size = New System.Drawing.Size(500, 120)
        Me.pnlTexts.TabIndex = 0
        '
        'UTexts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlTexts)
        Me.Name = "UTexts"
        Me.Size = New System.Drawing.Size(500, 120)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlTexts As System.Windows.Forms.Panel

End Class
