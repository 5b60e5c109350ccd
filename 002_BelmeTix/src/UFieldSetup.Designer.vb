<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UFieldSetup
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UFieldSetup))
        Me.Label1 = New System.Windows.Forms.Label
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblNotFound = New System.Windows.Forms.Label
        Me.lblShortName = New System.Windows.Forms.Label
        Me.lblStepIndex = New System.Windows.Forms.Label
        Me.picOiml = New System.Windows.Forms.PictureBox
        Me.UgLogo1 = New BelmeTix.UGLogo
        Me.ULogo1 = New BelmeTix.ULogo
        CType(Me.picOiml, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Location = New System.Drawing.Point(38, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Label1"
        '
        'TextBox1
        '
        Me.TextBox1.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.TextBox1.Location = New System.Drawing.Point(270, 0)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(150, 20)
        Me.TextBox1.TabIndex = 1
        '
        'ComboBox1
        '
        Me.ComboBox1.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.ComboBox1.DisplayMember = "Text"
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.DropDownWidth = 346
        Me.ComboBox1.Location = New System.Drawing.Point(270, 0)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(150, 21)
        Me.ComboBox1.TabIndex = 2
        Me.ComboBox1.ValueMember = "Value"
        Me.ComboBox1.Visible = False
        '
        'cmdHelp
        '
        Me.cmdHelp.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.cmdHelp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdHelp.ForeColor = System.Drawing.SystemColors.Control
        Me.cmdHelp.Image = CType(resources.GetObject("cmdHelp.Image"), System.Drawing.Image)
        Me.cmdHelp.Location = New System.Drawing.Point(494, 0)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(24, 21)
        Me.cmdHelp.TabIndex = 3
        Me.cmdHelp.TabStop = False
        '
        'lblNotFound
        '
        Me.lblNotFound.BackColor = System.Drawing.Color.Red
        Me.lblNotFound.Location = New System.Drawing.Point(520, 6)
        Me.lblNotFound.Name = "lblNotFound"
        Me.lblNotFound.Size = New System.Drawing.Size(10, 10)
        Me.lblNotFound.TabIndex = 6
        Me.lblNotFound.Visible = False
        '
        'lblShortName
        '
        Me.lblShortName.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblShortName.AutoSize = True
        Me.lblShortName.Location = New System.Drawing.Point(428, 0)
        Me.lblShortName.Name = "lblShortName"
        Me.lblShortName.Size = New System.Drawing.Size(39, 13)
        Me.lblShortName.TabIndex = 7
        Me.lblShortName.Text = "Label2"
        '
        'lblStepIndex
        '
        Me.lblStepIndex.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblStepIndex.AutoSize = True
        Me.lblStepIndex.Location = New System.Drawing.Point(8, 0)
        Me.lblStepIndex.Name = "lblStepIndex"
        Me.lblStepIndex.Size = New System.Drawing.Size(28, 13)
        Me.lblStepIndex.TabIndex = 8
        Me.lblStepIndex.Text = "000)"
        Me.lblStepIndex.Visible = False
        '
        'picOiml
        '
        Me.picOiml.Location = New System.Drawing.Point(533, 6)
        Me.picOiml.Name = "picOiml"
        Me.picOiml.Size = New System.Drawing.Size(12, 12)
        Me.picOiml.TabIndex = 9
        Me.picOiml.TabStop = False
        Me.picOiml.Visible = False
        '
        'UgLogo1
        '
        Me.UgLogo1.Language = Nothing
        Me.UgLogo1.Location = New System.Drawing.Point(122, 0)
        Me.UgLogo1.Logo = New Byte(639) {}
        Me.UgLogo1.Name = "UgLogo1"
        Me.UgLogo1.Size = New System.Drawing.Size(298, 36)
        Me.UgLogo1.TabIndex = 5
        '
        'ULogo1
        '
        Me.ULogo1.Language = Nothing
        Me.ULogo1.Location = New System.Drawing.Point(268, 0)
        Me.ULogo1.Logo = New Byte(47) {}
        Me.ULogo1.Name = "ULogo1"
        Me.ULogo1.Size = New System.Drawing.Size(152, 21)
        Me.ULogo1.TabIndex = 4
        '
        'UFieldSetup
        '
        Me.Controls.Add(Me.picOiml)
        Me.Controls.Add(Me.lblStepIndex)
        Me.Controls.Add(Me.lblShortName)
        Me.Controls.Add(Me.lblNotFound)
        Me.Controls.Add(Me.UgLogo1)
        Me.Controls.Add(Me.ULogo1)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.Label1)
        Me.Name = "UFieldSetup"
        Me.Size = New System.Drawing.Size(543, 21)
        CType(Me.picOiml, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ULogo1 As ULogo
    Friend WithEvents UgLogo1 As UGLogo
    Friend WithEvents lblNotFound As System.Windows.Forms.Label
    Friend WithEvents lblShortName As System.Windows.Forms.Label
    Friend WithEvents lblStepIndex As System.Windows.Forms.Label
    Friend WithEvents picOiml As System.Windows.Forms.PictureBox
End Class
