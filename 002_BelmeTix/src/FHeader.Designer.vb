Partial Class FHeader
    Inherits FormSimpleDialog

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.txtNotes = New System.Windows.Forms.TextBox()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblNotes = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.lblNumber = New System.Windows.Forms.Label()
        Me.lblEnable = New System.Windows.Forms.Label()
        Me.grpHeader1 = New System.Windows.Forms.GroupBox()
        Me.cmdClear1 = New System.Windows.Forms.Button()
        Me.cboFont1 = New System.Windows.Forms.ComboBox()
        Me.txtText1 = New System.Windows.Forms.TextBox()
        Me.lblText1 = New System.Windows.Forms.Label()
        Me.lblFont1 = New System.Windows.Forms.Label()
        Me.grpHeader2 = New System.Windows.Forms.GroupBox()
        Me.cmdClear2 = New System.Windows.Forms.Button()
        Me.cboFont2 = New System.Windows.Forms.ComboBox()
        Me.txtText2 = New System.Windows.Forms.TextBox()
        Me.lblText2 = New System.Windows.Forms.Label()
        Me.lblFont2 = New System.Windows.Forms.Label()
        Me.grpHeader3 = New System.Windows.Forms.GroupBox()
        Me.cmdClear3 = New System.Windows.Forms.Button()
        Me.cboFont3 = New System.Windows.Forms.ComboBox()
        Me.txtText3 = New System.Windows.Forms.TextBox()
        Me.lblText3 = New System.Windows.Forms.Label()
        Me.lblFont3 = New System.Windows.Forms.Label()
        Me.grpHeader4 = New System.Windows.Forms.GroupBox()
        Me.cmdClear4 = New System.Windows.Forms.Button()
        Me.cboFont4 = New System.Windows.Forms.ComboBox()
        Me.txtText4 = New System.Windows.Forms.TextBox()
        Me.lblText4 = New System.Windows.Forms.Label()
        Me.lblFont4 = New System.Windows.Forms.Label()
        Me.cboNumber = New System.Windows.Forms.ComboBox()
        Me.cboEnabled = New System.Windows.Forms.ComboBox()
        Me.cmdSend = New System.Windows.Forms.Button()
        Me.cmdGet = New System.Windows.Forms.Button()
        Me.lblSetup = New System.Windows.Forms.Label()
        Me.tmrTest = New System.Windows.Forms.Timer(Me.components)
        Me.lblPrinter = New System.Windows.Forms.Label()
        Me.cboPrinter = New System.Windows.Forms.ComboBox()
        Me.lblOldHeaders = New System.Windows.Forms.Label()
        Me.grpHeader1.SuspendLayout()
        Me.grpHeader2.SuspendLayout()
        Me.grpHeader3.SuspendLayout()
        Me.grpHeader4.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(8, 356)
        Me.grpSeparator.Size = New System.Drawing.Size(598, 8)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(446, 372)
        Me.cmdOk.Text = DTXT_MENU_FILE_SAVE
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(526, 372)
        Me.cmdCancel.Text = "&Exit"
        '
        'txtNotes
        '
        Me.txtNotes.AcceptsReturn = True
        Me.txtNotes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtNotes.Location = New System.Drawing.Point(8, 120)
        Me.txtNotes.MaxLength = 32000
        Me.txtNotes.Multiline = True
        Me.txtNotes.Name = "txtNotes"
        Me.txtNotes.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtNotes.Size = New System.Drawing.Size(224, 184)
        Me.txtNotes.TabIndex = 17
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(8, 24)
        Me.txtName.MaxLength = 50
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(224, 20)
        Me.txtName.TabIndex = 1
        '
        'lblNotes
        '
        Me.lblNotes.Location = New System.Drawing.Point(8, 101)
        Me.lblNotes.Name = "lblNotes"
        Me.lblNotes.Size = New System.Drawing.Size(160, 16)
        Me.lblNotes.TabIndex = 18
        Me.lblNotes.Text = "Notes"
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(8, 8)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(240, 16)
        Me.lblName.TabIndex = 15
        Me.lblName.Text = "Name"
        '
        'lblNumber
        '
        Me.lblNumber.AutoSize = True
        Me.lblNumber.Location = New System.Drawing.Point(248, 8)
        Me.lblNumber.Name = "lblNumber"
        Me.lblNumber.Size = New System.Drawing.Size(44, 13)
        Me.lblNumber.TabIndex = 19
        Me.lblNumber.Text = "Number"
        '
        'lblEnable
        '
        Me.lblEnable.AutoSize = True
        Me.lblEnable.Location = New System.Drawing.Point(312, 8)
        Me.lblEnable.Name = "lblEnable"
        Me.lblEnable.Size = New System.Drawing.Size(48, 13)
        Me.lblEnable.TabIndex = 21
        Me.lblEnable.Text = "Enabling"
        '
        'grpHeader1
        '
        Me.grpHeader1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpHeader1.Controls.Add(Me.cmdClear1)
        Me.grpHeader1.Controls.Add(Me.cboFont1)
        Me.grpHeader1.Controls.Add(Me.txtText1)
        Me.grpHeader1.Controls.Add(Me.lblText1)
        Me.grpHeader1.Controls.Add(Me.lblFont1)
        Me.grpHeader1.Location = New System.Drawing.Point(240, 56)
        Me.grpHeader1.Name = "grpHeader1"
        Me.grpHeader1.Size = New System.Drawing.Size(360, 56)
        Me.grpHeader1.TabIndex = 25
        Me.grpHeader1.TabStop = False
        Me.grpHeader1.Text = "Header 1"
        '
        'cmdClear1
        '
        Me.cmdClear1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClear1.Location = New System.Drawing.Point(304, 16)
        Me.cmdClear1.Name = "cmdClear1"
        Me.cmdClear1.Size = New System.Drawing.Size(48, 32)
        Me.cmdClear1.TabIndex = 33
        Me.cmdClear1.Text = "Clear"
        '
        'cboFont1
        '
        Me.cboFont1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFont1.Items.AddRange(New Object() {"Char 1", "Char 2"})
        Me.cboFont1.Location = New System.Drawing.Point(8, 30)
        Me.cboFont1.Name = "cboFont1"
        Me.cboFont1.Size = New System.Drawing.Size(56, 21)
        Me.cboFont1.TabIndex = 32
        '
        'txtText1
        '
        Me.txtText1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtText1.Font = New System.Drawing.Font("Consolas", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtText1.Location = New System.Drawing.Point(72, 29)
        Me.txtText1.MaxLength = 60
        Me.txtText1.Name = "txtText1"
        Me.txtText1.Size = New System.Drawing.Size(224, 23)
        Me.txtText1.TabIndex = 31
        '
        'lblText1
        '
        Me.lblText1.AutoSize = True
        Me.lblText1.Location = New System.Drawing.Point(72, 14)
        Me.lblText1.Name = "lblText1"
        Me.lblText1.Size = New System.Drawing.Size(28, 13)
        Me.lblText1.TabIndex = 30
        Me.lblText1.Text = "Text"
        '
        'lblFont1
        '
        Me.lblFont1.AutoSize = True
        Me.lblFont1.Location = New System.Drawing.Point(8, 14)
        Me.lblFont1.Name = "lblFont1"
        Me.lblFont1.Size = New System.Drawing.Size(28, 13)
        Me.lblFont1.TabIndex = 28
        Me.lblFont1.Text = "Font"
        '
        'grpHeader2
        '
        Me.grpHeader2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpHeader2.Controls.Add(Me.cmdClear2)
        Me.grpHeader2.Controls.Add(Me.cboFont2)
        Me.grpHeader2.Controls.Add(Me.txtText2)
        Me.grpHeader2.Controls.Add(Me.lblText2)
        Me.grpHeader2.Controls.Add(Me.lblFont2)
        Me.grpHeader2.Location = New System.Drawing.Point(240, 120)
        Me.grpHeader2.Name = "grpHeader2"
        Me.grpHeader2.Size = New System.Drawing.Size(360, 56)
        Me.grpHeader2.TabIndex = 26
        Me.grpHeader2.TabStop = False
        Me.grpHeader2.Text = "Header 2"
        '
        'cmdClear2
        '
        Me.cmdClear2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClear2.Location = New System.Drawing.Point(304, 16)
        Me.cmdClear2.Name = "cmdClear2"
        Me.cmdClear2.Size = New System.Drawing.Size(48, 32)
        Me.cmdClear2.TabIndex = 34
        Me.cmdClear2.Text = "Clear"
        '
        'cboFont2
        '
        Me.cboFont2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFont2.Items.AddRange(New Object() {"Char 1", "Char 2"})
        Me.cboFont2.Location = New System.Drawing.Point(8, 30)
        Me.cboFont2.Name = "cboFont2"
        Me.cboFont2.Size = New System.Drawing.Size(56, 21)
        Me.cboFont2.TabIndex = 33
        '
        'txtText2
        '
        Me.txtText2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtText2.Font = New System.Drawing.Font("Consolas", 9.75!)
        Me.txtText2.Location = New System.Drawing.Point(72, 29)
        Me.txtText2.MaxLength = 60
        Me.txtText2.Name = "txtText2"
        Me.txtText2.Size = New System.Drawing.Size(224, 23)
        Me.txtText2.TabIndex = 31
        '
        'lblText2
        '
        Me.lblText2.AutoSize = True
        Me.lblText2.Location = New System.Drawing.Point(72, 14)
        Me.lblText2.Name = "lblText2"
        Me.lblText2.Size = New System.Drawing.Size(28, 13)
        Me.lblText2.TabIndex = 30
        Me.lblText2.Text = "Text"
        '
        'lblFont2
        '
        Me.lblFont2.AutoSize = True
        Me.lblFont2.Location = New System.Drawing.Point(8, 14)
        Me.lblFont2.Name = "lblFont2"
        Me.lblFont2.Size = New System.Drawing.Size(28, 13)
        Me.lblFont2.TabIndex = 28
        Me.lblFont2.Text = "Font"
        '
        'grpHeader3
        '
        Me.grpHeader3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpHeader3.Controls.Add(Me.cmdClear3)
        Me.grpHeader3.Controls.Add(Me.cboFont3)
        Me.grpHeader3.Controls.Add(Me.txtText3)
        Me.grpHeader3.Controls.Add(Me.lblText3)
        Me.grpHeader3.Controls.Add(Me.lblFont3)
        Me.grpHeader3.Location = New System.Drawing.Point(240, 184)
        Me.grpHeader3.Name = "grpHeader3"
        Me.grpHeader3.Size = New System.Drawing.Size(360, 56)
        Me.grpHeader3.TabIndex = 27
        Me.grpHeader3.TabStop = False
        Me.grpHeader3.Text = "Header 3"
        '
        'cmdClear3
        '
        Me.cmdClear3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClear3.Location = New System.Drawing.Point(304, 16)
        Me.cmdClear3.Name = "cmdClear3"
        Me.cmdClear3.Size = New System.Drawing.Size(48, 32)
        Me.cmdClear3.TabIndex = 34
        Me.cmdClear3.Text = "Clear"
        '
        'cboFont3
        '
        Me.cboFont3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFont3.Items.AddRange(New Object() {"Char 1", "Char 2"})
        Me.cboFont3.Location = New System.Drawing.Point(8, 30)
        Me.cboFont3.Name = "cboFont3"
        Me.cboFont3.Size = New System.Drawing.Size(56, 21)
        Me.cboFont3.TabIndex = 33
        '
        'txtText3
        '
        Me.txtText3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtText3.Font = New System.Drawing.Font("Consolas", 9.75!)
        Me.txtText3.Location = New System.Drawing.Point(72, 29)
        Me.txtText3.MaxLength = 60
        Me.txtText3.Name = "txtText3"
        Me.txtText3.Size = New System.Drawing.Size(224, 23)
        Me.txtText3.TabIndex = 31
        '
        'lblText3
        '
        Me.lblText3.AutoSize = True
        Me.lblText3.Location = New System.Drawing.Point(72, 14)
        Me.lblText3.Name = "lblText3"
        Me.lblText3.Size = New System.Drawing.Size(28, 13)
        Me.lblText3.TabIndex = 30
        Me.lblText3.Text = "Text"
        '
        'lblFont3
        '
        Me.lblFont3.AutoSize = True
        Me.lblFont3.Location = New System.Drawing.Point(8, 14)
        Me.lblFont3.Name = "lblFont3"
        Me.lblFont3.Size = New System.Drawing.Size(28, 13)
        Me.lblFont3.TabIndex = 28
        Me.lblFont3.Text = "Font"
        '
        'grpHeader4
        '
        Me.grpHeader4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpHeader4.Controls.Add(Me.cmdClear4)
        Me.grpHeader4.Controls.Add(Me.cboFont4)
        Me.grpHeader4.Controls.Add(Me.txtText4)
        Me.grpHeader4.Controls.Add(Me.lblText4)
        Me.grpHeader4.Controls.Add(Me.lblFont4)
        Me.grpHeader4.Location = New System.Drawing.Point(240, 248)
        Me.grpHeader4.Name = "grpHeader4"
        Me.grpHeader4.Size = New System.Drawing.Size(360, 56)
        Me.grpHeader4.TabIndex = 28
        Me.grpHeader4.TabStop = False
        Me.grpHeader4.Text = "Header 4"
        '
        'cmdClear4
        '
        Me.cmdClear4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClear4.Location = New System.Drawing.Point(304, 16)
        Me.cmdClear4.Name = "cmdClear4"
        Me.cmdClear4.Size = New System.Drawing.Size(48, 32)
        Me.cmdClear4.TabIndex = 34
        Me.cmdClear4.Text = "Clear"
        '
        'cboFont4
        '
        Me.cboFont4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFont4.Items.AddRange(New Object() {"Char 1", "Char 2"})
        Me.cboFont4.Location = New System.Drawing.Point(8, 30)
        Me.cboFont4.Name = "cboFont4"
        Me.cboFont4.Size = New System.Drawing.Size(56, 21)
        Me.cboFont4.TabIndex = 33
        '
        'txtText4
        '
        Me.txtText4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtText4.Font = New System.Drawing.Font("Consolas", 9.75!)
        Me.txtText4.Location = New System.Drawing.Point(72, 29)
        Me.txtText4.MaxLength = 60
        Me.txtText4.Name = "txtText4"
        Me.txtText4.Size = New System.Drawing.Size(224, 23)
        Me.txtText4.TabIndex = 31
        '
        'lblText4
        '
        Me.lblText4.AutoSize = True
        Me.lblText4.Location = New System.Drawing.Point(72, 14)
        Me.lblText4.Name = "lblText4"
        Me.lblText4.Size = New System.Drawing.Size(28, 13)
        Me.lblText4.TabIndex = 30
        Me.lblText4.Text = "Text"
        '
        'lblFont4
        '
        Me.lblFont4.AutoSize = True
        Me.lblFont4.Location = New System.Drawing.Point(8, 14)
        Me.lblFont4.Name = "lblFont4"
        Me.lblFont4.Size = New System.Drawing.Size(28, 13)
        Me.lblFont4.TabIndex = 28
        Me.lblFont4.Text = "Font"
        '
        'cboNumber
        '
        Me.cboNumber.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNumber.Items.AddRange(New Object() {"0", "1", "2", "3", "4"})
        Me.cboNumber.Location = New System.Drawing.Point(248, 24)
        Me.cboNumber.Name = "cboNumber"
        Me.cboNumber.Size = New System.Drawing.Size(56, 21)
        Me.cboNumber.TabIndex = 33
        '
        'cboEnabled
        '
        Me.cboEnabled.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboEnabled.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEnabled.DropDownWidth = 350
        Me.cboEnabled.Location = New System.Drawing.Point(312, 24)
        Me.cboEnabled.Name = "cboEnabled"
        Me.cboEnabled.Size = New System.Drawing.Size(224, 21)
        Me.cboEnabled.TabIndex = 34
        '
        'cmdSend
        '
        Me.cmdSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSend.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cmdSend.Location = New System.Drawing.Point(8, 372)
        Me.cmdSend.Name = "cmdSend"
        Me.cmdSend.Size = New System.Drawing.Size(75, 24)
        Me.cmdSend.TabIndex = 36
        Me.cmdSend.Text = "Send"
        '
        'cmdGet
        '
        Me.cmdGet.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdGet.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cmdGet.Enabled = False
        Me.cmdGet.Location = New System.Drawing.Point(88, 372)
        Me.cmdGet.Name = "cmdGet"
        Me.cmdGet.Size = New System.Drawing.Size(75, 24)
        Me.cmdGet.TabIndex = 35
        Me.cmdGet.Text = "Get"
        '
        'lblSetup
        '
        Me.lblSetup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSetup.BackColor = System.Drawing.SystemColors.Info
        Me.lblSetup.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSetup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSetup.ForeColor = System.Drawing.Color.Firebrick
        Me.lblSetup.Location = New System.Drawing.Point(8, 337)
        Me.lblSetup.Name = "lblSetup"
        Me.lblSetup.Size = New System.Drawing.Size(592, 18)
        Me.lblSetup.TabIndex = 37
        Me.lblSetup.Text = "The instrument is not in setup enviroment: headers will not be saved and will be " & _
            "actived only to next turn-off."
        Me.lblSetup.Visible = False
        '
        'tmrTest
        '
        Me.tmrTest.Interval = 5000
        '
        'lblPrinter
        '
        Me.lblPrinter.AutoSize = True
        Me.lblPrinter.Location = New System.Drawing.Point(8, 56)
        Me.lblPrinter.Name = "lblPrinter"
        Me.lblPrinter.Size = New System.Drawing.Size(37, 13)
        Me.lblPrinter.TabIndex = 38
        Me.lblPrinter.Text = "Printer"
        '
        'cboPrinter
        '
        Me.cboPrinter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPrinter.FormattingEnabled = True
        Me.cboPrinter.Location = New System.Drawing.Point(8, 72)
        Me.cboPrinter.Name = "cboPrinter"
        Me.cboPrinter.Size = New System.Drawing.Size(224, 21)
        Me.cboPrinter.TabIndex = 39
        '
        'lblOldHeaders
        '
        Me.lblOldHeaders.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOldHeaders.BackColor = System.Drawing.SystemColors.Info
        Me.lblOldHeaders.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblOldHeaders.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOldHeaders.ForeColor = System.Drawing.Color.Firebrick
        Me.lblOldHeaders.Location = New System.Drawing.Point(8, 314)
        Me.lblOldHeaders.Name = "lblOldHeaders"
        Me.lblOldHeaders.Size = New System.Drawing.Size(592, 18)
        Me.lblOldHeaders.TabIndex = 40
        Me.lblOldHeaders.Text = "With this scale version only capital letters are allowed"
        Me.lblOldHeaders.Visible = False
        '
        'FHeader
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(610, 401)
        Me.Controls.Add(Me.lblOldHeaders)
        Me.Controls.Add(Me.cboPrinter)
        Me.Controls.Add(Me.lblPrinter)
        Me.Controls.Add(Me.lblSetup)
        Me.Controls.Add(Me.cmdSend)
        Me.Controls.Add(Me.cmdGet)
        Me.Controls.Add(Me.cboEnabled)
        Me.Controls.Add(Me.cboNumber)
        Me.Controls.Add(Me.grpHeader4)
        Me.Controls.Add(Me.grpHeader3)
        Me.Controls.Add(Me.grpHeader2)
        Me.Controls.Add(Me.grpHeader1)
        Me.Controls.Add(Me.lblEnable)
        Me.Controls.Add(Me.lblNumber)
        Me.Controls.Add(Me.txtNotes)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblNotes)
        Me.Controls.Add(Me.lblName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpButton = False
        Me.Name = "FHeader"
        Me.ResourceFile = "belmetix.resources"
        Me.ResourceName = "IconHeaders"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Header's Management"
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.Controls.SetChildIndex(Me.lblName, 0)
        Me.Controls.SetChildIndex(Me.lblNotes, 0)
        Me.Controls.SetChildIndex(Me.txtName, 0)
        Me.Controls.SetChildIndex(Me.txtNotes, 0)
        Me.Controls.SetChildIndex(Me.lblNumber, 0)
        Me.Controls.SetChildIndex(Me.lblEnable, 0)
        Me.Controls.SetChildIndex(Me.grpHeader1, 0)
        Me.Controls.SetChildIndex(Me.grpHeader2, 0)
        Me.Controls.SetChildIndex(Me.grpHeader3, 0)
        Me.Controls.SetChildIndex(Me.grpHeader4, 0)
        Me.Controls.SetChildIndex(Me.cboNumber, 0)
        Me.Controls.SetChildIndex(Me.cboEnabled, 0)
        Me.Controls.SetChildIndex(Me.cmdGet, 0)
        Me.Controls.SetChildIndex(Me.cmdSend, 0)
        Me.Controls.SetChildIndex(Me.lblSetup, 0)
        Me.Controls.SetChildIndex(Me.lblPrinter, 0)
        Me.Controls.SetChildIndex(Me.cboPrinter, 0)
        Me.Controls.SetChildIndex(Me.lblOldHeaders, 0)
        Me.grpHeader1.ResumeLayout(False)
        Me.grpHeader1.PerformLayout()
        Me.grpHeader2.ResumeLayout(False)
        Me.grpHeader2.PerformLayout()
        Me.grpHeader3.ResumeLayout(False)
        Me.grpHeader3.PerformLayout()
        Me.grpHeader4.ResumeLayout(False)
        Me.grpHeader4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtNotes As System.Windows.Forms.TextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblNotes As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblNumber As System.Windows.Forms.Label
    Friend WithEvents lblEnable As System.Windows.Forms.Label
    Friend WithEvents grpHeader1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblText1 As System.Windows.Forms.Label
    Friend WithEvents lblFont1 As System.Windows.Forms.Label
    Friend WithEvents grpHeader2 As System.Windows.Forms.GroupBox
    Friend WithEvents lblText2 As System.Windows.Forms.Label
    Friend WithEvents lblFont2 As System.Windows.Forms.Label
    Friend WithEvents grpHeader3 As System.Windows.Forms.GroupBox
    Friend WithEvents lblText3 As System.Windows.Forms.Label
    Friend WithEvents lblFont3 As System.Windows.Forms.Label
    Friend WithEvents grpHeader4 As System.Windows.Forms.GroupBox
    Friend WithEvents lblText4 As System.Windows.Forms.Label
    Friend WithEvents lblFont4 As System.Windows.Forms.Label
    Friend WithEvents cboFont1 As System.Windows.Forms.ComboBox
    Friend WithEvents cboNumber As System.Windows.Forms.ComboBox
    Friend WithEvents cboEnabled As System.Windows.Forms.ComboBox
    Friend WithEvents txtText1 As System.Windows.Forms.TextBox
    Friend WithEvents txtText2 As System.Windows.Forms.TextBox
    Friend WithEvents txtText3 As System.Windows.Forms.TextBox
    Friend WithEvents txtText4 As System.Windows.Forms.TextBox
    Friend WithEvents cboFont2 As System.Windows.Forms.ComboBox
    Friend WithEvents cboFont3 As System.Windows.Forms.ComboBox
    Friend WithEvents cboFont4 As System.Windows.Forms.ComboBox
    Friend WithEvents cmdSend As System.Windows.Forms.Button
    Friend WithEvents cmdGet As System.Windows.Forms.Button
    Friend WithEvents cmdClear1 As System.Windows.Forms.Button
    Friend WithEvents cmdClear2 As System.Windows.Forms.Button
    Friend WithEvents cmdClear3 As System.Windows.Forms.Button
    Friend WithEvents cmdClear4 As System.Windows.Forms.Button
    Friend WithEvents lblSetup As System.Windows.Forms.Label
    Friend WithEvents tmrTest As System.Windows.Forms.Timer
    Friend WithEvents lblPrinter As System.Windows.Forms.Label
    Friend WithEvents cboPrinter As System.Windows.Forms.ComboBox
    Friend WithEvents lblOldHeaders As System.Windows.Forms.Label
End Class
