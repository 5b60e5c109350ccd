<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FToolSelect
    Inherits Dallaza.FormSimpleDialog

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblCalib = New System.Windows.Forms.Label()
        Me.lblCalib2 = New System.Windows.Forms.Label()
        Me.radCalib = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.radCalib2 = New System.Windows.Forms.RadioButton()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(8, 298)
        Me.grpSeparator.Size = New System.Drawing.Size(515, 8)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(363, 314)
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(443, 314)
        '
        'lblTitle
        '
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(12, 9)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(493, 43)
        Me.lblTitle.TabIndex = 5
        Me.lblTitle.Text = DTXT_SELECT_CALIBTOOLS
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCalib
        '
        Me.lblCalib.Location = New System.Drawing.Point(12, 233)
        Me.lblCalib.Name = "lblCalib"
        Me.lblCalib.Size = New System.Drawing.Size(230, 37)
        Me.lblCalib.TabIndex = 6
        Me.lblCalib.Text = "For all other instruments"
        '
        'lblCalib2
        '
        Me.lblCalib2.Location = New System.Drawing.Point(272, 233)
        Me.lblCalib2.Name = "lblCalib2"
        Me.lblCalib2.Size = New System.Drawing.Size(233, 37)
        Me.lblCalib2.TabIndex = 7
        Me.lblCalib2.Text = "For E-AF03, E-AF08, E-AF09"
        '
        'radCalib
        '
        Me.radCalib.AutoSize = True
        Me.radCalib.Checked = True
        Me.radCalib.Location = New System.Drawing.Point(74, 273)
        Me.radCalib.Name = "radCalib"
        Me.radCalib.Size = New System.Drawing.Size(107, 17)
        Me.radCalib.TabIndex = 8
        Me.radCalib.TabStop = True
        Me.radCalib.Text = "Calibration Tool 1"
        Me.radCalib.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(258, 59)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(2, 231)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        '
        'radCalib2
        '
        Me.radCalib2.AutoSize = True
        Me.radCalib2.Location = New System.Drawing.Point(331, 273)
        Me.radCalib2.Name = "radCalib2"
        Me.radCalib2.Size = New System.Drawing.Size(107, 17)
        Me.radCalib2.TabIndex = 10
        Me.radCalib2.Text = "Calibration Tool 2"
        Me.radCalib2.UseVisualStyleBackColor = True
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = My.Resources.Resources.calib2_small
        Me.PictureBox2.Location = New System.Drawing.Point(275, 71)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(230, 150)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox2.TabIndex = 4
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.calib_small
        Me.PictureBox1.Location = New System.Drawing.Point(12, 71)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(230, 150)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'FToolSelect
        '
        Me.ClientSize = New System.Drawing.Size(527, 343)
        Me.Controls.Add(Me.radCalib2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.radCalib)
        Me.Controls.Add(Me.lblCalib2)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lblCalib)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FToolSelect"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Calibration Tool"
        Me.Controls.SetChildIndex(Me.lblCalib, 0)
        Me.Controls.SetChildIndex(Me.lblTitle, 0)
        Me.Controls.SetChildIndex(Me.PictureBox1, 0)
        Me.Controls.SetChildIndex(Me.PictureBox2, 0)
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.Controls.SetChildIndex(Me.lblCalib2, 0)
        Me.Controls.SetChildIndex(Me.radCalib, 0)
        Me.Controls.SetChildIndex(Me.GroupBox1, 0)
        Me.Controls.SetChildIndex(Me.radCalib2, 0)
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblCalib As System.Windows.Forms.Label
    Friend WithEvents lblCalib2 As System.Windows.Forms.Label
    Friend WithEvents radCalib As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents radCalib2 As System.Windows.Forms.RadioButton
End Class
