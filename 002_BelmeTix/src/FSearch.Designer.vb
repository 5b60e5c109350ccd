<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FSearch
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
        Me.lblFind = New System.Windows.Forms.Label()
        Me.txtFind = New System.Windows.Forms.TextBox()
        Me.grpDirection = New System.Windows.Forms.GroupBox()
        Me.radDown = New System.Windows.Forms.RadioButton()
        Me.radUp = New System.Windows.Forms.RadioButton()
        Me.chkMatchCase = New System.Windows.Forms.CheckBox()
        Me.btnFind = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.picFind = New System.Windows.Forms.PictureBox()
        Me.grpDirection.SuspendLayout()
        CType(Me.picFind, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblFind
        '
        Me.lblFind.AutoSize = True
        Me.lblFind.Location = New System.Drawing.Point(49, 20)
        Me.lblFind.Name = "lblFind"
        Me.lblFind.Size = New System.Drawing.Size(30, 13)
        Me.lblFind.TabIndex = 0
        Me.lblFind.Text = "Find:"
        '
        'txtFind
        '
        Me.txtFind.Location = New System.Drawing.Point(95, 17)
        Me.txtFind.Name = "txtFind"
        Me.txtFind.Size = New System.Drawing.Size(227, 20)
        Me.txtFind.TabIndex = 0
        '
        'grpDirection
        '
        Me.grpDirection.Controls.Add(Me.radDown)
        Me.grpDirection.Controls.Add(Me.radUp)
        Me.grpDirection.Location = New System.Drawing.Point(158, 49)
        Me.grpDirection.Name = "grpDirection"
        Me.grpDirection.Size = New System.Drawing.Size(164, 49)
        Me.grpDirection.TabIndex = 3
        Me.grpDirection.TabStop = False
        Me.grpDirection.Text = "Direction"
        '
        'radDown
        '
        Me.radDown.AutoSize = True
        Me.radDown.Checked = True
        Me.radDown.Location = New System.Drawing.Point(86, 19)
        Me.radDown.Name = "radDown"
        Me.radDown.Size = New System.Drawing.Size(53, 17)
        Me.radDown.TabIndex = 3
        Me.radDown.TabStop = True
        Me.radDown.Text = "Down"
        Me.radDown.UseVisualStyleBackColor = True
        '
        'radUp
        '
        Me.radUp.AutoSize = True
        Me.radUp.Location = New System.Drawing.Point(6, 19)
        Me.radUp.Name = "radUp"
        Me.radUp.Size = New System.Drawing.Size(39, 17)
        Me.radUp.TabIndex = 2
        Me.radUp.Text = "Up"
        Me.radUp.UseVisualStyleBackColor = True
        '
        'chkMatchCase
        '
        Me.chkMatchCase.AutoSize = True
        Me.chkMatchCase.Location = New System.Drawing.Point(8, 68)
        Me.chkMatchCase.Name = "chkMatchCase"
        Me.chkMatchCase.Size = New System.Drawing.Size(82, 17)
        Me.chkMatchCase.TabIndex = 1
        Me.chkMatchCase.Text = "Match case"
        Me.chkMatchCase.UseVisualStyleBackColor = True
        '
        'btnFind
        '
        Me.btnFind.Location = New System.Drawing.Point(136, 113)
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Size = New System.Drawing.Size(90, 25)
        Me.btnFind.TabIndex = 4
        Me.btnFind.Text = "Find"
        Me.btnFind.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(232, 113)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 25)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'picFind
        '
        Me.picFind.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picFind.Image = My.Resources.Resources.Find32
        Me.picFind.Location = New System.Drawing.Point(8, 12)
        Me.picFind.Name = "picFind"
        Me.picFind.Size = New System.Drawing.Size(32, 32)
        Me.picFind.TabIndex = 1
        Me.picFind.TabStop = False
        '
        'FSearch
        '
        Me.AcceptButton = Me.btnFind
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(334, 150)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnFind)
        Me.Controls.Add(Me.chkMatchCase)
        Me.Controls.Add(Me.grpDirection)
        Me.Controls.Add(Me.txtFind)
        Me.Controls.Add(Me.picFind)
        Me.Controls.Add(Me.lblFind)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FSearch"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Find"
        Me.grpDirection.ResumeLayout(False)
        Me.grpDirection.PerformLayout()
        CType(Me.picFind, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblFind As System.Windows.Forms.Label
    Friend WithEvents picFind As System.Windows.Forms.PictureBox
    Friend WithEvents txtFind As System.Windows.Forms.TextBox
    Friend WithEvents grpDirection As System.Windows.Forms.GroupBox
    Friend WithEvents radDown As System.Windows.Forms.RadioButton
    Friend WithEvents radUp As System.Windows.Forms.RadioButton
    Friend WithEvents chkMatchCase As System.Windows.Forms.CheckBox
    Friend WithEvents btnFind As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
