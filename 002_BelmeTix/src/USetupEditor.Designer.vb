<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class USetupEditor
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblHeader1 As System.Windows.Forms.Label
    Friend WithEvents txtHeader1 As System.Windows.Forms.TextBox
    Friend WithEvents lblHeader2 As System.Windows.Forms.Label
    Friend WithEvents txtHeader2 As System.Windows.Forms.TextBox
    Friend WithEvents lblHeader4 As System.Windows.Forms.Label
    Friend WithEvents txtHeader4 As System.Windows.Forms.TextBox
    Friend WithEvents lblHeader3 As System.Windows.Forms.Label
    Friend WithEvents txtHeader3 As System.Windows.Forms.TextBox
    Friend WithEvents lblHeight1 As System.Windows.Forms.Label
    Friend WithEvents lblHeight2 As System.Windows.Forms.Label
    Friend WithEvents lblHeight3 As System.Windows.Forms.Label
    Friend WithEvents lblHeight4 As System.Windows.Forms.Label
    Friend WithEvents cboAlt1 As System.Windows.Forms.ComboBox
    Friend WithEvents cboAlt2 As System.Windows.Forms.ComboBox
    Friend WithEvents cboAlt3 As System.Windows.Forms.ComboBox
    Friend WithEvents cboAlt4 As System.Windows.Forms.ComboBox
    Friend WithEvents btnClear4 As System.Windows.Forms.Button
    Friend WithEvents btnClear3 As System.Windows.Forms.Button
    Friend WithEvents btnClear2 As System.Windows.Forms.Button
    Friend WithEvents btnClear1 As System.Windows.Forms.Button
    Friend WithEvents lblTxtr As System.Windows.Forms.Label
    Friend WithEvents cmbHeader As System.Windows.Forms.ComboBox

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtHeader1 = New System.Windows.Forms.TextBox
        Me.lblHeader1 = New System.Windows.Forms.Label
        Me.lblHeader2 = New System.Windows.Forms.Label
        Me.txtHeader2 = New System.Windows.Forms.TextBox
        Me.lblHeader4 = New System.Windows.Forms.Label
        Me.txtHeader4 = New System.Windows.Forms.TextBox
        Me.lblHeader3 = New System.Windows.Forms.Label
        Me.txtHeader3 = New System.Windows.Forms.TextBox
        Me.cboAlt1 = New System.Windows.Forms.ComboBox
        Me.lblHeight1 = New System.Windows.Forms.Label
        Me.lblHeight2 = New System.Windows.Forms.Label
        Me.cboAlt2 = New System.Windows.Forms.ComboBox
        Me.lblHeight3 = New System.Windows.Forms.Label
        Me.cboAlt3 = New System.Windows.Forms.ComboBox
        Me.lblHeight4 = New System.Windows.Forms.Label
        Me.cboAlt4 = New System.Windows.Forms.ComboBox
        Me.btnClear4 = New System.Windows.Forms.Button
        Me.btnClear3 = New System.Windows.Forms.Button
        Me.btnClear2 = New System.Windows.Forms.Button
        Me.btnClear1 = New System.Windows.Forms.Button
        Me.cmbHeader = New System.Windows.Forms.ComboBox
        Me.lblTxtr = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'txtHeader1
        '
        Me.txtHeader1.Location = New System.Drawing.Point(8, 72)
        Me.txtHeader1.MaxLength = 24
        Me.txtHeader1.Name = "txtHeader1"
        Me.txtHeader1.Size = New System.Drawing.Size(416, 20)
        Me.txtHeader1.TabIndex = 3
        '
        'lblHeader1
        '
        Me.lblHeader1.Location = New System.Drawing.Point(8, 56)
        Me.lblHeader1.Name = "lblHeader1"
        Me.lblHeader1.Size = New System.Drawing.Size(104, 16)
        Me.lblHeader1.TabIndex = 1
        Me.lblHeader1.Text = "Header 1"
        '
        'lblHeader2
        '
        Me.lblHeader2.Location = New System.Drawing.Point(8, 120)
        Me.lblHeader2.Name = "lblHeader2"
        Me.lblHeader2.Size = New System.Drawing.Size(104, 16)
        Me.lblHeader2.TabIndex = 3
        Me.lblHeader2.Text = "Header 2"
        '
        'txtHeader2
        '
        Me.txtHeader2.Location = New System.Drawing.Point(8, 136)
        Me.txtHeader2.MaxLength = 24
        Me.txtHeader2.Name = "txtHeader2"
        Me.txtHeader2.Size = New System.Drawing.Size(416, 20)
        Me.txtHeader2.TabIndex = 6
        '
        'lblHeader4
        '
        Me.lblHeader4.Location = New System.Drawing.Point(8, 248)
        Me.lblHeader4.Name = "lblHeader4"
        Me.lblHeader4.Size = New System.Drawing.Size(104, 16)
        Me.lblHeader4.TabIndex = 7
        Me.lblHeader4.Text = "Header 4"
        '
        'txtHeader4
        '
        Me.txtHeader4.Location = New System.Drawing.Point(8, 264)
        Me.txtHeader4.MaxLength = 24
        Me.txtHeader4.Name = "txtHeader4"
        Me.txtHeader4.Size = New System.Drawing.Size(416, 20)
        Me.txtHeader4.TabIndex = 12
        '
        'lblHeader3
        '
        Me.lblHeader3.Location = New System.Drawing.Point(8, 184)
        Me.lblHeader3.Name = "lblHeader3"
        Me.lblHeader3.Size = New System.Drawing.Size(104, 16)
        Me.lblHeader3.TabIndex = 5
        Me.lblHeader3.Text = "Header 3 "
        '
        'txtHeader3
        '
        Me.txtHeader3.Location = New System.Drawing.Point(8, 200)
        Me.txtHeader3.MaxLength = 24
        Me.txtHeader3.Name = "txtHeader3"
        Me.txtHeader3.Size = New System.Drawing.Size(416, 20)
        Me.txtHeader3.TabIndex = 9
        '
        'cboAlt1
        '
        Me.cboAlt1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAlt1.Items.AddRange(New Object() {"ALt 1", "ALt 2"})
        Me.cboAlt1.Location = New System.Drawing.Point(152, 32)
        Me.cboAlt1.Name = "cboAlt1"
        Me.cboAlt1.Size = New System.Drawing.Size(184, 21)
        Me.cboAlt1.TabIndex = 1
        '
        'lblHeight1
        '
        Me.lblHeight1.Location = New System.Drawing.Point(8, 32)
        Me.lblHeight1.Name = "lblHeight1"
        Me.lblHeight1.Size = New System.Drawing.Size(144, 16)
        Me.lblHeight1.TabIndex = 9
        Me.lblHeight1.Text = "Header 1's  height"
        '
        'lblHeight2
        '
        Me.lblHeight2.Location = New System.Drawing.Point(8, 96)
        Me.lblHeight2.Name = "lblHeight2"
        Me.lblHeight2.Size = New System.Drawing.Size(144, 16)
        Me.lblHeight2.TabIndex = 11
        Me.lblHeight2.Text = "Header 2's  height"
        '
        'cboAlt2
        '
        Me.cboAlt2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAlt2.Items.AddRange(New Object() {"ALt 1", "ALt 2"})
        Me.cboAlt2.Location = New System.Drawing.Point(152, 96)
        Me.cboAlt2.Name = "cboAlt2"
        Me.cboAlt2.Size = New System.Drawing.Size(184, 21)
        Me.cboAlt2.TabIndex = 4
        '
        'lblHeight3
        '
        Me.lblHeight3.Location = New System.Drawing.Point(8, 160)
        Me.lblHeight3.Name = "lblHeight3"
        Me.lblHeight3.Size = New System.Drawing.Size(144, 16)
        Me.lblHeight3.TabIndex = 13
        Me.lblHeight3.Text = "Header 3's  height"
        '
        'cboAlt3
        '
        Me.cboAlt3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAlt3.Items.AddRange(New Object() {"ALt 1", "ALt 2"})
        Me.cboAlt3.Location = New System.Drawing.Point(152, 160)
        Me.cboAlt3.Name = "cboAlt3"
        Me.cboAlt3.Size = New System.Drawing.Size(184, 21)
        Me.cboAlt3.TabIndex = 7
        '
        'lblHeight4
        '
        Me.lblHeight4.Location = New System.Drawing.Point(8, 224)
        Me.lblHeight4.Name = "lblHeight4"
        Me.lblHeight4.Size = New System.Drawing.Size(144, 16)
        Me.lblHeight4.TabIndex = 15
        Me.lblHeight4.Text = "Header 4's  height"
        '
        'cboAlt4
        '
        Me.cboAlt4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAlt4.Items.AddRange(New Object() {"ALt 1", "ALt 2"})
        Me.cboAlt4.Location = New System.Drawing.Point(152, 224)
        Me.cboAlt4.Name = "cboAlt4"
        Me.cboAlt4.Size = New System.Drawing.Size(184, 21)
        Me.cboAlt4.TabIndex = 10
        '
        'btnClear4
        '
        Me.btnClear4.Location = New System.Drawing.Point(344, 224)
        Me.btnClear4.Name = "btnClear4"
        Me.btnClear4.Size = New System.Drawing.Size(80, 21)
        Me.btnClear4.TabIndex = 11
        Me.btnClear4.Text = "Clear..."
        '
        'btnClear3
        '
        Me.btnClear3.Location = New System.Drawing.Point(344, 160)
        Me.btnClear3.Name = "btnClear3"
        Me.btnClear3.Size = New System.Drawing.Size(80, 21)
        Me.btnClear3.TabIndex = 8
        Me.btnClear3.Text = "Clear..."
        '
        'btnClear2
        '
        Me.btnClear2.Location = New System.Drawing.Point(344, 96)
        Me.btnClear2.Name = "btnClear2"
        Me.btnClear2.Size = New System.Drawing.Size(80, 21)
        Me.btnClear2.TabIndex = 5
        Me.btnClear2.Text = "Clear..."
        '
        'btnClear1
        '
        Me.btnClear1.Location = New System.Drawing.Point(344, 32)
        Me.btnClear1.Name = "btnClear1"
        Me.btnClear1.Size = New System.Drawing.Size(80, 21)
        Me.btnClear1.TabIndex = 2
        Me.btnClear1.Text = "Clear..."
        '
        'cmbHeader
        '
        Me.cmbHeader.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbHeader.Items.AddRange(New Object() {"0 - No Headers", "1 - Print Header in totalizer mode", "2 - Always Print Header  "})
        Me.cmbHeader.Location = New System.Drawing.Point(152, 0)
        Me.cmbHeader.Name = "cmbHeader"
        Me.cmbHeader.Size = New System.Drawing.Size(184, 21)
        Me.cmbHeader.TabIndex = 0
        '
        'lblTxtr
        '
        Me.lblTxtr.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTxtr.Location = New System.Drawing.Point(8, 8)
        Me.lblTxtr.Name = "lblTxtr"
        Me.lblTxtr.Size = New System.Drawing.Size(136, 16)
        Me.lblTxtr.TabIndex = 22
        Me.lblTxtr.Text = "Headers"
        '
        'USetupEditor
        '
        Me.Controls.Add(Me.lblTxtr)
        Me.Controls.Add(Me.cmbHeader)
        Me.Controls.Add(Me.btnClear1)
        Me.Controls.Add(Me.btnClear2)
        Me.Controls.Add(Me.btnClear3)
        Me.Controls.Add(Me.btnClear4)
        Me.Controls.Add(Me.lblHeight4)
        Me.Controls.Add(Me.cboAlt4)
        Me.Controls.Add(Me.lblHeight3)
        Me.Controls.Add(Me.cboAlt3)
        Me.Controls.Add(Me.lblHeight2)
        Me.Controls.Add(Me.cboAlt2)
        Me.Controls.Add(Me.lblHeight1)
        Me.Controls.Add(Me.cboAlt1)
        Me.Controls.Add(Me.lblHeader4)
        Me.Controls.Add(Me.txtHeader4)
        Me.Controls.Add(Me.lblHeader3)
        Me.Controls.Add(Me.txtHeader3)
        Me.Controls.Add(Me.lblHeader2)
        Me.Controls.Add(Me.txtHeader2)
        Me.Controls.Add(Me.lblHeader1)
        Me.Controls.Add(Me.txtHeader1)
        Me.Name = "USetupEditor"
        Me.Size = New System.Drawing.Size(432, 288)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
