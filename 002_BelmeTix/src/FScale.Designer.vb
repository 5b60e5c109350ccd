Partial Class FScale

  Protected Overrides Sub Dispose(ByVal disposing As Boolean) 'Dispose del form originale.
    If disposing Then If Not (components Is Nothing) Then components.Dispose()
    MyBase.Dispose(disposing)
  End Sub
  Friend WithEvents lblSN As System.Windows.Forms.Label
  Friend WithEvents txtSN As System.Windows.Forms.TextBox
  Friend WithEvents txtVersion As System.Windows.Forms.TextBox
  Friend WithEvents lblVersion As System.Windows.Forms.Label
  Friend WithEvents txtNotes As System.Windows.Forms.TextBox
  Friend WithEvents lblNotes As System.Windows.Forms.Label
  Friend WithEvents CMDGet As System.Windows.Forms.Button
  Friend WithEvents cmdConsole As System.Windows.Forms.Button
  Friend WithEvents cmdStructure As System.Windows.Forms.Button
  Friend WithEvents btnOffLine As System.Windows.Forms.Button
  Friend WithEvents grpOffLine As System.Windows.Forms.GroupBox
  Friend WithEvents lblOffLanguage As System.Windows.Forms.Label
  Friend WithEvents lblOffVersion As System.Windows.Forms.Label
  Friend WithEvents lblOffModel As System.Windows.Forms.Label
  Friend WithEvents cboOffLanguage As System.Windows.Forms.ComboBox
  Friend WithEvents cboOffVersion As System.Windows.Forms.ComboBox
  Friend WithEvents cboOffModel As System.Windows.Forms.ComboBox
  Friend WithEvents pgbScale As System.Windows.Forms.ProgressBar
  Friend WithEvents lblInsertionLanguage As System.Windows.Forms.Label
  Friend WithEvents cboInsertionLanguage As System.Windows.Forms.ComboBox
  Friend WithEvents txtSerialNumber As System.Windows.Forms.TextBox
  Friend WithEvents lblDescription As System.Windows.Forms.Label
  Friend WithEvents lblOffLineHelp As System.Windows.Forms.Label
  Friend WithEvents lblInslangHelp As System.Windows.Forms.Label
  Friend WithEvents lblComValue As System.Windows.Forms.Label
  Friend WithEvents btnScaleComChange As System.Windows.Forms.Button
  Friend WithEvents btnScaleComSet As System.Windows.Forms.Button
  Friend WithEvents chkScaleCom As System.Windows.Forms.CheckBox
  'Richiesto da Progettazione Windows Form
  Private components As System.ComponentModel.IContainer

  'NOTA: la procedura che segue è richiesta da Progettazione Windows Form.
  'Può essere modificata con Progettazione Windows Form.  
  'Non modificarla nell'editor del codice.
  <DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.lblSN = New System.Windows.Forms.Label()
    Me.txtSN = New System.Windows.Forms.TextBox()
    Me.txtVersion = New System.Windows.Forms.TextBox()
    Me.lblVersion = New System.Windows.Forms.Label()
    Me.txtNotes = New System.Windows.Forms.TextBox()
    Me.lblNotes = New System.Windows.Forms.Label()
    Me.CMDGet = New System.Windows.Forms.Button()
    Me.cmdConsole = New System.Windows.Forms.Button()
    Me.cmdStructure = New System.Windows.Forms.Button()
    Me.btnOffLine = New System.Windows.Forms.Button()
    Me.grpOffLine = New System.Windows.Forms.GroupBox()
    Me.lblOffLanguage = New System.Windows.Forms.Label()
    Me.lblOffVersion = New System.Windows.Forms.Label()
    Me.lblOffModel = New System.Windows.Forms.Label()
    Me.cboOffLanguage = New System.Windows.Forms.ComboBox()
    Me.cboOffVersion = New System.Windows.Forms.ComboBox()
    Me.cboOffModel = New System.Windows.Forms.ComboBox()
    Me.pgbScale = New System.Windows.Forms.ProgressBar()
    Me.lblInsertionLanguage = New System.Windows.Forms.Label()
    Me.cboInsertionLanguage = New System.Windows.Forms.ComboBox()
    Me.txtSerialNumber = New System.Windows.Forms.TextBox()
    Me.lblDescription = New System.Windows.Forms.Label()
    Me.lblOffLineHelp = New System.Windows.Forms.Label()
    Me.lblInslangHelp = New System.Windows.Forms.Label()
    Me.lblComValue = New System.Windows.Forms.Label()
    Me.btnScaleComChange = New System.Windows.Forms.Button()
    Me.btnScaleComSet = New System.Windows.Forms.Button()
    Me.chkScaleCom = New System.Windows.Forms.CheckBox()
    Me.grpOffLine.SuspendLayout()
    Me.SuspendLayout()
    '
    'grpSeparator
    '
    Me.grpSeparator.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.grpSeparator.Location = New System.Drawing.Point(4, 342)
    Me.grpSeparator.Size = New System.Drawing.Size(583, 8)
    '
    'cmdOk
    '
    Me.cmdOk.Anchor = System.Windows.Forms.AnchorStyles.Right
    Me.cmdOk.Location = New System.Drawing.Point(396, 365)
    Me.cmdOk.Size = New System.Drawing.Size(88, 32)
    Me.cmdOk.Text = "&Save && Exit"
    '
    'cmdCancel
    '
    Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Right
    Me.cmdCancel.Location = New System.Drawing.Point(493, 365)
    Me.cmdCancel.Size = New System.Drawing.Size(88, 32)
    Me.cmdCancel.Text = "&Exit"
    '
    'lblSN
    '
    Me.lblSN.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lblSN.Location = New System.Drawing.Point(322, 9)
    Me.lblSN.Name = "lblSN"
    Me.lblSN.Size = New System.Drawing.Size(254, 16)
    Me.lblSN.TabIndex = 0
    Me.lblSN.Text = "Serial number"
    '
    'txtSN
    '
    Me.txtSN.Location = New System.Drawing.Point(8, 25)
    Me.txtSN.MaxLength = 50
    Me.txtSN.Name = "txtSN"
    Me.txtSN.Size = New System.Drawing.Size(261, 20)
    Me.txtSN.TabIndex = 0
    '
    'txtVersion
    '
    Me.txtVersion.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtVersion.Enabled = False
    Me.txtVersion.Location = New System.Drawing.Point(8, 64)
    Me.txtVersion.MaxLength = 50
    Me.txtVersion.Name = "txtVersion"
    Me.txtVersion.Size = New System.Drawing.Size(575, 20)
    Me.txtVersion.TabIndex = 1
    '
    'lblVersion
    '
    Me.lblVersion.Location = New System.Drawing.Point(8, 48)
    Me.lblVersion.Name = "lblVersion"
    Me.lblVersion.Size = New System.Drawing.Size(240, 16)
    Me.lblVersion.TabIndex = 4
    Me.lblVersion.Text = "Version"
    '
    'txtNotes
    '
    Me.txtNotes.AcceptsReturn = True
    Me.txtNotes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtNotes.Location = New System.Drawing.Point(8, 104)
    Me.txtNotes.MaxLength = 32000
    Me.txtNotes.Multiline = True
    Me.txtNotes.Name = "txtNotes"
    Me.txtNotes.ScrollBars = System.Windows.Forms.ScrollBars.Both
    Me.txtNotes.Size = New System.Drawing.Size(575, 54)
    Me.txtNotes.TabIndex = 2
    '
    'lblNotes
    '
    Me.lblNotes.Location = New System.Drawing.Point(8, 88)
    Me.lblNotes.Name = "lblNotes"
    Me.lblNotes.Size = New System.Drawing.Size(160, 16)
    Me.lblNotes.TabIndex = 14
    Me.lblNotes.Text = "Notes"
    '
    'CMDGet
    '
    Me.CMDGet.Anchor = System.Windows.Forms.AnchorStyles.Left
    Me.CMDGet.Cursor = System.Windows.Forms.Cursors.Arrow
    Me.CMDGet.Location = New System.Drawing.Point(105, 364)
    Me.CMDGet.Name = "CMDGet"
    Me.CMDGet.Size = New System.Drawing.Size(88, 32)
    Me.CMDGet.TabIndex = 5
    Me.CMDGet.Text = "Read Version"
    '
    'cmdConsole
    '
    Me.cmdConsole.Anchor = System.Windows.Forms.AnchorStyles.Left
    Me.cmdConsole.Cursor = System.Windows.Forms.Cursors.Arrow
    Me.cmdConsole.Location = New System.Drawing.Point(8, 364)
    Me.cmdConsole.Name = "cmdConsole"
    Me.cmdConsole.Size = New System.Drawing.Size(88, 32)
    Me.cmdConsole.TabIndex = 4
    Me.cmdConsole.Text = "Console"
    Me.cmdConsole.Visible = False
    '
    'cmdStructure
    '
    Me.cmdStructure.Anchor = System.Windows.Forms.AnchorStyles.Left
    Me.cmdStructure.Cursor = System.Windows.Forms.Cursors.Arrow
    Me.cmdStructure.Enabled = False
    Me.cmdStructure.Location = New System.Drawing.Point(202, 364)
    Me.cmdStructure.Name = "cmdStructure"
    Me.cmdStructure.Size = New System.Drawing.Size(88, 32)
    Me.cmdStructure.TabIndex = 6
    Me.cmdStructure.Text = "Read Structure"
    Me.cmdStructure.Visible = False
    '
    'btnOffLine
    '
    Me.btnOffLine.Anchor = System.Windows.Forms.AnchorStyles.Left
    Me.btnOffLine.Location = New System.Drawing.Point(299, 364)
    Me.btnOffLine.Name = "btnOffLine"
    Me.btnOffLine.Size = New System.Drawing.Size(88, 32)
    Me.btnOffLine.TabIndex = 15
    Me.btnOffLine.Text = "Work off-line"
    Me.btnOffLine.UseVisualStyleBackColor = True
    '
    'grpOffLine
    '
    Me.grpOffLine.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.grpOffLine.Controls.Add(Me.lblOffLanguage)
    Me.grpOffLine.Controls.Add(Me.lblOffVersion)
    Me.grpOffLine.Controls.Add(Me.lblOffModel)
    Me.grpOffLine.Controls.Add(Me.cboOffLanguage)
    Me.grpOffLine.Controls.Add(Me.cboOffVersion)
    Me.grpOffLine.Controls.Add(Me.cboOffModel)
    Me.grpOffLine.Enabled = False
    Me.grpOffLine.Location = New System.Drawing.Point(8, 255)
    Me.grpOffLine.Name = "grpOffLine"
    Me.grpOffLine.Size = New System.Drawing.Size(573, 62)
    Me.grpOffLine.TabIndex = 16
    Me.grpOffLine.TabStop = False
    Me.grpOffLine.Text = "Off-line"
    '
    'lblOffLanguage
    '
    Me.lblOffLanguage.Location = New System.Drawing.Point(364, 16)
    Me.lblOffLanguage.Name = "lblOffLanguage"
    Me.lblOffLanguage.Size = New System.Drawing.Size(163, 16)
    Me.lblOffLanguage.TabIndex = 5
    Me.lblOffLanguage.Text = "Language"
    Me.lblOffLanguage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'lblOffVersion
    '
    Me.lblOffVersion.Location = New System.Drawing.Point(185, 16)
    Me.lblOffVersion.Name = "lblOffVersion"
    Me.lblOffVersion.Size = New System.Drawing.Size(163, 16)
    Me.lblOffVersion.TabIndex = 4
    Me.lblOffVersion.Text = "Version"
    Me.lblOffVersion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'lblOffModel
    '
    Me.lblOffModel.Location = New System.Drawing.Point(6, 16)
    Me.lblOffModel.Name = "lblOffModel"
    Me.lblOffModel.Size = New System.Drawing.Size(163, 16)
    Me.lblOffModel.TabIndex = 3
    Me.lblOffModel.Text = "Model"
    Me.lblOffModel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'cboOffLanguage
    '
    Me.cboOffLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cboOffLanguage.FormattingEnabled = True
    Me.cboOffLanguage.Location = New System.Drawing.Point(366, 35)
    Me.cboOffLanguage.Name = "cboOffLanguage"
    Me.cboOffLanguage.Size = New System.Drawing.Size(161, 21)
    Me.cboOffLanguage.TabIndex = 2
    '
    'cboOffVersion
    '
    Me.cboOffVersion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cboOffVersion.FormattingEnabled = True
    Me.cboOffVersion.Location = New System.Drawing.Point(187, 35)
    Me.cboOffVersion.Name = "cboOffVersion"
    Me.cboOffVersion.Size = New System.Drawing.Size(161, 21)
    Me.cboOffVersion.TabIndex = 1
    '
    'cboOffModel
    '
    Me.cboOffModel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cboOffModel.FormattingEnabled = True
    Me.cboOffModel.Location = New System.Drawing.Point(8, 35)
    Me.cboOffModel.Name = "cboOffModel"
    Me.cboOffModel.Size = New System.Drawing.Size(161, 21)
    Me.cboOffModel.TabIndex = 0
    '
    'pgbScale
    '
    Me.pgbScale.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.pgbScale.Location = New System.Drawing.Point(8, 323)
    Me.pgbScale.Name = "pgbScale"
    Me.pgbScale.Size = New System.Drawing.Size(578, 14)
    Me.pgbScale.Step = 1
    Me.pgbScale.TabIndex = 17
    Me.pgbScale.Visible = False
    '
    'lblInsertionLanguage
    '
    Me.lblInsertionLanguage.AutoSize = True
    Me.lblInsertionLanguage.Location = New System.Drawing.Point(8, 181)
    Me.lblInsertionLanguage.Name = "lblInsertionLanguage"
    Me.lblInsertionLanguage.Size = New System.Drawing.Size(37, 13)
    Me.lblInsertionLanguage.TabIndex = 18
    Me.lblInsertionLanguage.Text = "Printer"
    '
    'cboInsertionLanguage
    '
    Me.cboInsertionLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cboInsertionLanguage.FormattingEnabled = True
    Me.cboInsertionLanguage.Location = New System.Drawing.Point(69, 178)
    Me.cboInsertionLanguage.Name = "cboInsertionLanguage"
    Me.cboInsertionLanguage.Size = New System.Drawing.Size(200, 21)
    Me.cboInsertionLanguage.TabIndex = 19
    '
    'txtSerialNumber
    '
    Me.txtSerialNumber.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtSerialNumber.Location = New System.Drawing.Point(322, 25)
    Me.txtSerialNumber.MaxLength = 50
    Me.txtSerialNumber.Name = "txtSerialNumber"
    Me.txtSerialNumber.Size = New System.Drawing.Size(261, 20)
    Me.txtSerialNumber.TabIndex = 20
    '
    'lblDescription
    '
    Me.lblDescription.Location = New System.Drawing.Point(5, 9)
    Me.lblDescription.Name = "lblDescription"
    Me.lblDescription.Size = New System.Drawing.Size(254, 16)
    Me.lblDescription.TabIndex = 21
    Me.lblDescription.Text = "Description"
    '
    'lblOffLineHelp
    '
    Me.lblOffLineHelp.Location = New System.Drawing.Point(319, 112)
    Me.lblOffLineHelp.Name = "lblOffLineHelp"
    Me.lblOffLineHelp.Size = New System.Drawing.Size(191, 40)
    Me.lblOffLineHelp.TabIndex = 22
    Me.lblOffLineHelp.Text = "Press 'Off line' to create/modify the scale with no instrument connected"
    Me.lblOffLineHelp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'lblInslangHelp
    '
    Me.lblInslangHelp.Location = New System.Drawing.Point(277, 162)
    Me.lblInslangHelp.Name = "lblInslangHelp"
    Me.lblInslangHelp.Size = New System.Drawing.Size(306, 47)
    Me.lblInslangHelp.TabIndex = 23
    Me.lblInslangHelp.Text = "Printer used to encode the textual parameters of setup and database textual field" & _
    "s. Default printer for new print formats."
    Me.lblInslangHelp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'lblComValue
    '
    Me.lblComValue.AutoSize = True
    Me.lblComValue.Location = New System.Drawing.Point(34, 233)
    Me.lblComValue.Name = "lblComValue"
    Me.lblComValue.Size = New System.Drawing.Size(145, 13)
    Me.lblComValue.TabIndex = 25
    Me.lblComValue.Text = "TCP 203.0.113.220:30000"
    Me.lblComValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'btnScaleComChange
    '
    Me.btnScaleComChange.Anchor = System.Windows.Forms.AnchorStyles.Left
    Me.btnScaleComChange.Cursor = System.Windows.Forms.Cursors.Arrow
    Me.btnScaleComChange.Location = New System.Drawing.Point(396, 218)
    Me.btnScaleComChange.Name = "btnScaleComChange"
    Me.btnScaleComChange.Size = New System.Drawing.Size(88, 32)
    Me.btnScaleComChange.TabIndex = 26
    Me.btnScaleComChange.Text = "Change"
    '
    'btnScaleComSet
    '
    Me.btnScaleComSet.Anchor = System.Windows.Forms.AnchorStyles.Left
    Me.btnScaleComSet.Cursor = System.Windows.Forms.Cursors.Arrow
    Me.btnScaleComSet.Location = New System.Drawing.Point(495, 218)
    Me.btnScaleComSet.Name = "btnScaleComSet"
    Me.btnScaleComSet.Size = New System.Drawing.Size(88, 32)
    Me.btnScaleComSet.TabIndex = 27
    Me.btnScaleComSet.Text = "Set equal current"
    '
    'chkScaleCom
    '
    Me.chkScaleCom.AutoSize = True
    Me.chkScaleCom.Location = New System.Drawing.Point(17, 212)
    Me.chkScaleCom.Name = "chkScaleCom"
    Me.chkScaleCom.Size = New System.Drawing.Size(181, 17)
    Me.chkScaleCom.TabIndex = 28
    Me.chkScaleCom.Text = "Link communication port to scale"
    Me.chkScaleCom.UseVisualStyleBackColor = True
    '
    'FScale
    '
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.ClientSize = New System.Drawing.Size(593, 419)
    Me.Controls.Add(Me.chkScaleCom)
    Me.Controls.Add(Me.btnScaleComSet)
    Me.Controls.Add(Me.btnScaleComChange)
    Me.Controls.Add(Me.lblComValue)
    Me.Controls.Add(Me.lblInslangHelp)
    Me.Controls.Add(Me.lblOffLineHelp)
    Me.Controls.Add(Me.lblDescription)
    Me.Controls.Add(Me.txtSerialNumber)
    Me.Controls.Add(Me.cboInsertionLanguage)
    Me.Controls.Add(Me.lblInsertionLanguage)
    Me.Controls.Add(Me.pgbScale)
    Me.Controls.Add(Me.grpOffLine)
    Me.Controls.Add(Me.btnOffLine)
    Me.Controls.Add(Me.cmdStructure)
    Me.Controls.Add(Me.cmdConsole)
    Me.Controls.Add(Me.CMDGet)
    Me.Controls.Add(Me.txtNotes)
    Me.Controls.Add(Me.lblNotes)
    Me.Controls.Add(Me.txtVersion)
    Me.Controls.Add(Me.lblVersion)
    Me.Controls.Add(Me.txtSN)
    Me.Controls.Add(Me.lblSN)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.HelpButton = False
    Me.Name = "FScale"
    Me.ResourceFile = "belmetix.resources"
    Me.ResourceName = "IconScale"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Scale's Management"
    Me.Controls.SetChildIndex(Me.lblSN, 0)
    Me.Controls.SetChildIndex(Me.txtSN, 0)
    Me.Controls.SetChildIndex(Me.lblVersion, 0)
    Me.Controls.SetChildIndex(Me.txtVersion, 0)
    Me.Controls.SetChildIndex(Me.lblNotes, 0)
    Me.Controls.SetChildIndex(Me.txtNotes, 0)
    Me.Controls.SetChildIndex(Me.CMDGet, 0)
    Me.Controls.SetChildIndex(Me.cmdConsole, 0)
    Me.Controls.SetChildIndex(Me.grpSeparator, 0)
    Me.Controls.SetChildIndex(Me.cmdOk, 0)
    Me.Controls.SetChildIndex(Me.cmdCancel, 0)
    Me.Controls.SetChildIndex(Me.cmdStructure, 0)
    Me.Controls.SetChildIndex(Me.btnOffLine, 0)
    Me.Controls.SetChildIndex(Me.grpOffLine, 0)
    Me.Controls.SetChildIndex(Me.pgbScale, 0)
    Me.Controls.SetChildIndex(Me.lblInsertionLanguage, 0)
    Me.Controls.SetChildIndex(Me.cboInsertionLanguage, 0)
    Me.Controls.SetChildIndex(Me.txtSerialNumber, 0)
    Me.Controls.SetChildIndex(Me.lblDescription, 0)
    Me.Controls.SetChildIndex(Me.lblOffLineHelp, 0)
    Me.Controls.SetChildIndex(Me.lblInslangHelp, 0)
    Me.Controls.SetChildIndex(Me.lblComValue, 0)
    Me.Controls.SetChildIndex(Me.btnScaleComChange, 0)
    Me.Controls.SetChildIndex(Me.btnScaleComSet, 0)
    Me.Controls.SetChildIndex(Me.chkScaleCom, 0)
    Me.grpOffLine.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

End Class
