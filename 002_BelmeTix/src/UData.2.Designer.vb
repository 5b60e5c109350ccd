Partial Class UData
    Inherits System.Windows.Forms.UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UData))
        Me.ImgList = New System.Windows.Forms.ImageList(Me.components)
        Me.MNU = New System.Windows.Forms.ContextMenu()
        Me.ImgBig = New System.Windows.Forms.ImageList(Me.components)
        Me.MNUView = New System.Windows.Forms.ContextMenu()
        Me.mnuDetails = New System.Windows.Forms.MenuItem()
        Me.mnuBig = New System.Windows.Forms.MenuItem()
        Me.mnuIcons = New System.Windows.Forms.MenuItem()
        Me.mnuEditRich = New System.Windows.Forms.ContextMenu()
        Me.mnuEditUndo = New System.Windows.Forms.MenuItem()
        Me.mnuEditRedo = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.mnuEditCut = New System.Windows.Forms.MenuItem()
        Me.mnuEditCopy = New System.Windows.Forms.MenuItem()
        Me.MnuEditPaste = New System.Windows.Forms.MenuItem()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.mnuEditSelectAll = New System.Windows.Forms.MenuItem()
        Me.imlAscii = New System.Windows.Forms.ImageList(Me.components)
        Me.trmRTBox = New System.Windows.Forms.Timer(Me.components)
        Me.scMain = New System.Windows.Forms.SplitContainer()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.tabPrint = New System.Windows.Forms.TabControl()
        Me.tabFormat = New System.Windows.Forms.TabPage()
        Me.cboLanguage = New System.Windows.Forms.ComboBox()
        Me.lblLanguage = New System.Windows.Forms.Label()
        Me.chkRaw = New System.Windows.Forms.CheckBox()
        Me.cboTerminator = New System.Windows.Forms.ComboBox()
        Me.lblTerm = New System.Windows.Forms.Label()
        Me.btnFormatHelp = New System.Windows.Forms.Button()
        Me.cboPrinter = New System.Windows.Forms.ComboBox()
        Me.lblPrinter = New System.Windows.Forms.Label()
        Me.txtNumber = New System.Windows.Forms.TextBox()
        Me.lblFormatNo = New System.Windows.Forms.Label()
        Me.txtNotes = New System.Windows.Forms.TextBox()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblNotes = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.tabVariable = New System.Windows.Forms.TabPage()
        Me.btnPrintData = New System.Windows.Forms.Button()
        Me.chkFilterData = New System.Windows.Forms.CheckBox()
        Me.btnInsert = New System.Windows.Forms.Button()
        Me.btnFind = New System.Windows.Forms.Button()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.txtExample = New System.Windows.Forms.TextBox()
        Me.lblExample = New System.Windows.Forms.Label()
        Me.lstVarData = New System.Windows.Forms.ListView()
        Me.colValue = New System.Windows.Forms.ColumnHeader()
        Me.colDescription = New System.Windows.Forms.ColumnHeader()
        Me.tabParameter = New System.Windows.Forms.TabPage()
        Me.btnPrintDataVariables = New System.Windows.Forms.Button()
        Me.chkFilterDataPar = New System.Windows.Forms.CheckBox()
        Me.wbrParameterHelp = New System.Windows.Forms.WebBrowser()
        Me.btnInsertPar = New System.Windows.Forms.Button()
        Me.lblParameterHelp = New System.Windows.Forms.Label()
        Me.txtParameter = New System.Windows.Forms.TextBox()
        Me.lblParameter = New System.Windows.Forms.Label()
        Me.btnFindPar = New System.Windows.Forms.Button()
        Me.txtSearchPar = New System.Windows.Forms.TextBox()
        Me.lstVarDataParam = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.tabDisplayFormat = New System.Windows.Forms.TabPage()
        Me.wbrDisplayHelp = New System.Windows.Forms.WebBrowser()
        Me.btnInsertDisplay = New System.Windows.Forms.Button()
        Me.lblDisplayHelp = New System.Windows.Forms.Label()
        Me.btnFindDisplay = New System.Windows.Forms.Button()
        Me.txtSearchDisplay = New System.Windows.Forms.TextBox()
        Me.lblSearchDisplay = New System.Windows.Forms.Label()
        Me.lstDisplayFormat = New System.Windows.Forms.ListView()
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader()
        Me.tabAscii = New System.Windows.Forms.TabPage()
        Me.btnNextAsciiPage = New System.Windows.Forms.Button()
        Me.btnPrevAsciiPage = New System.Windows.Forms.Button()
        Me.btnInsertAscii = New System.Windows.Forms.Button()
        Me.lstAscii = New System.Windows.Forms.ListView()
        Me.colChar = New System.Windows.Forms.ColumnHeader()
        Me.colDecValue = New System.Windows.Forms.ColumnHeader()
        Me.colHex = New System.Windows.Forms.ColumnHeader()
        Me.tabPrinter = New System.Windows.Forms.TabPage()
        Me.grpPrinterFeatures = New System.Windows.Forms.GroupBox()
        Me.chkLF = New System.Windows.Forms.CheckBox()
        Me.chkCR = New System.Windows.Forms.CheckBox()
        Me.cboPrinterColumns = New System.Windows.Forms.ComboBox()
        Me.lblInch = New System.Windows.Forms.Label()
        Me.txtPaperWidthValueInch = New System.Windows.Forms.TextBox()
        Me.lblmm = New System.Windows.Forms.Label()
        Me.txtPaperWidthValuemm = New System.Windows.Forms.TextBox()
        Me.txtDpiValue = New System.Windows.Forms.TextBox()
        Me.lblNewLineChars = New System.Windows.Forms.Label()
        Me.lblColumns = New System.Windows.Forms.Label()
        Me.lblPaperWidth = New System.Windows.Forms.Label()
        Me.lblDPI = New System.Windows.Forms.Label()
        Me.btnInsertCommand = New System.Windows.Forms.Button()
        Me.lstPrinterCommands = New System.Windows.Forms.ListView()
        Me.colCommands = New System.Windows.Forms.ColumnHeader()
        Me.colFormat = New System.Windows.Forms.ColumnHeader()
        Me.lblSelectedPrinter = New System.Windows.Forms.Label()
        Me.tabBasic = New System.Windows.Forms.TabPage()
        Me.btnPrintBasic = New System.Windows.Forms.Button()
        Me.lblIncompatible = New System.Windows.Forms.Label()
        Me.btnBasicManual = New System.Windows.Forms.Button()
        Me.lblBasicVersion = New System.Windows.Forms.Label()
        Me.chkBasicFilter = New System.Windows.Forms.CheckBox()
        Me.txtBasicFilter = New System.Windows.Forms.TextBox()
        Me.wbrBasicHelp = New System.Windows.Forms.WebBrowser()
        Me.btnInsertBasic = New System.Windows.Forms.Button()
        Me.lblBasicHelp = New System.Windows.Forms.Label()
        Me.lstBasic = New System.Windows.Forms.ListView()
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader()
        Me.tabTokens = New System.Windows.Forms.TabPage()
        Me.wbrTokenHelp = New System.Windows.Forms.WebBrowser()
        Me.btnInsertToken = New System.Windows.Forms.Button()
        Me.lstTokens = New System.Windows.Forms.ListView()
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader()
        Me.TVData = New System.Windows.Forms.TreeView()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.scPrint = New System.Windows.Forms.SplitContainer()
        Me.SciEditor = New ScintillaNET.Scintilla()
        Me.picRuler = New System.Windows.Forms.PictureBox()
        Me.RTFData = New BelmeTix.RTFBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblPreview = New System.Windows.Forms.Label()
        Me.btnCloseEditFormat = New System.Windows.Forms.Button()
        Me.pgbPreview = New System.Windows.Forms.ProgressBar()
        Me.picPreview = New System.Windows.Forms.PictureBox()
        Me.LVData = New System.Windows.Forms.ListView()
        CType(Me.scMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scMain.Panel1.SuspendLayout()
        Me.scMain.Panel2.SuspendLayout()
        Me.scMain.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.tabPrint.SuspendLayout()
        Me.tabFormat.SuspendLayout()
        Me.tabVariable.SuspendLayout()
        Me.tabParameter.SuspendLayout()
        Me.tabDisplayFormat.SuspendLayout()
        Me.tabAscii.SuspendLayout()
        Me.tabPrinter.SuspendLayout()
        Me.grpPrinterFeatures.SuspendLayout()
        Me.tabBasic.SuspendLayout()
        Me.tabTokens.SuspendLayout()
        Me.Panel3.SuspendLayout()
        CType(Me.scPrint, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scPrint.Panel1.SuspendLayout()
        Me.scPrint.Panel2.SuspendLayout()
        Me.scPrint.SuspendLayout()
        CType(Me.picRuler, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.picPreview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImgList
        '
        Me.ImgList.ImageStream = CType(resources.GetObject("ImgList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgList.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgList.Images.SetKeyName(0, "")
        Me.ImgList.Images.SetKeyName(1, "")
        Me.ImgList.Images.SetKeyName(2, "")
        Me.ImgList.Images.SetKeyName(3, "")
        Me.ImgList.Images.SetKeyName(4, "")
        Me.ImgList.Images.SetKeyName(5, "")
        Me.ImgList.Images.SetKeyName(6, "")
        Me.ImgList.Images.SetKeyName(7, "")
        Me.ImgList.Images.SetKeyName(8, "")
        Me.ImgList.Images.SetKeyName(9, "")
        Me.ImgList.Images.SetKeyName(10, "")
        Me.ImgList.Images.SetKeyName(11, "")
        Me.ImgList.Images.SetKeyName(12, "")
        Me.ImgList.Images.SetKeyName(13, "attachment-icon.png")
        Me.ImgList.Images.SetKeyName(14, "Customers Deleted 16.ICO")
        Me.ImgList.Images.SetKeyName(15, "Customers  Updated 16.ico")
        Me.ImgList.Images.SetKeyName(16, "App.ico")
        Me.ImgList.Images.SetKeyName(17, "Display16.ico")
        '
        'ImgBig
        '
        Me.ImgBig.ImageStream = CType(resources.GetObject("ImgBig.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgBig.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgBig.Images.SetKeyName(0, "")
        Me.ImgBig.Images.SetKeyName(1, "")
        Me.ImgBig.Images.SetKeyName(2, "")
        Me.ImgBig.Images.SetKeyName(3, "")
        Me.ImgBig.Images.SetKeyName(4, "")
        Me.ImgBig.Images.SetKeyName(5, "")
        Me.ImgBig.Images.SetKeyName(6, "")
        Me.ImgBig.Images.SetKeyName(7, "")
        Me.ImgBig.Images.SetKeyName(8, "")
        Me.ImgBig.Images.SetKeyName(9, "")
        Me.ImgBig.Images.SetKeyName(10, "")
        Me.ImgBig.Images.SetKeyName(11, "")
        Me.ImgBig.Images.SetKeyName(12, "")
        Me.ImgBig.Images.SetKeyName(13, "attachment-icon32.png")
        Me.ImgBig.Images.SetKeyName(14, "Customers Deleted.ICO")
        Me.ImgBig.Images.SetKeyName(15, "Customers  Updated.ICO")
        Me.ImgBig.Images.SetKeyName(16, "App.ico")
        Me.ImgBig.Images.SetKeyName(17, "Display.ico")
        '
        'MNUView
        '
        Me.MNUView.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuDetails, Me.mnuBig, Me.mnuIcons})
        '
        'mnuDetails
        '
        Me.mnuDetails.Index = 0
        Me.mnuDetails.Text = DTXT_MENU_VIEW_DETAILS
        '
        'mnuBig
        '
        Me.mnuBig.Index = 1
        Me.mnuBig.Text = DTXT_MENU_VIEW_ICONS
        '
        'mnuIcons
        '
        Me.mnuIcons.Index = 2
        Me.mnuIcons.Text = "Small Icons"
        '
        'mnuEditRich
        '
        Me.mnuEditRich.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuEditUndo, Me.mnuEditRedo, Me.MenuItem2, Me.mnuEditCut, Me.mnuEditCopy, Me.MnuEditPaste, Me.MenuItem1, Me.mnuEditSelectAll})
        '
        'mnuEditUndo
        '
        Me.mnuEditUndo.Index = 0
        Me.mnuEditUndo.Shortcut = System.Windows.Forms.Shortcut.CtrlZ
        Me.mnuEditUndo.Text = DTXT_MNUPRN_UNDO
        '
        'mnuEditRedo
        '
        Me.mnuEditRedo.Index = 1
        Me.mnuEditRedo.Shortcut = System.Windows.Forms.Shortcut.CtrlY
        Me.mnuEditRedo.Text = DTXT_MNUPRN_REDO
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 2
        Me.MenuItem2.Text = "-"
        '
        'mnuEditCut
        '
        Me.mnuEditCut.Index = 3
        Me.mnuEditCut.Shortcut = System.Windows.Forms.Shortcut.CtrlX
        Me.mnuEditCut.Text = DTXT_MNUPRN_CUT
        '
        'mnuEditCopy
        '
        Me.mnuEditCopy.Index = 4
        Me.mnuEditCopy.Shortcut = System.Windows.Forms.Shortcut.CtrlC
        Me.mnuEditCopy.Text = DTXT_MNUPRN_COPY
        '
        'MnuEditPaste
        '
        Me.MnuEditPaste.Index = 5
        Me.MnuEditPaste.Shortcut = System.Windows.Forms.Shortcut.CtrlV
        Me.MnuEditPaste.Text = DTXT_MNUPRN_PASTE
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 6
        Me.MenuItem1.Text = "-"
        '
        'mnuEditSelectAll
        '
        Me.mnuEditSelectAll.Index = 7
        Me.mnuEditSelectAll.Text = "Select All"
        '
        'imlAscii
        '
        Me.imlAscii.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.imlAscii.ImageSize = New System.Drawing.Size(1, 22)
        Me.imlAscii.TransparentColor = System.Drawing.Color.Transparent
        '
        'trmRTBox
        '
        Me.trmRTBox.Enabled = True
        '
        'scMain
        '
        Me.scMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scMain.Location = New System.Drawing.Point(0, 0)
        Me.scMain.Name = "scMain"
        '
        'scMain.Panel1
        '
        Me.scMain.Panel1.Controls.Add(Me.Panel2)
        '
        'scMain.Panel2
        '
        Me.scMain.Panel2.Controls.Add(Me.Panel3)
        Me.scMain.Size = New System.Drawing.Size(1155, 616)
        Me.scMain.SplitterDistance = 385
        Me.scMain.TabIndex = 13
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.tabPrint)
        Me.Panel2.Controls.Add(Me.TVData)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(385, 616)
        Me.Panel2.TabIndex = 11
        '
        'tabPrint
        '
        Me.tabPrint.Controls.Add(Me.tabFormat)
        Me.tabPrint.Controls.Add(Me.tabVariable)
        Me.tabPrint.Controls.Add(Me.tabParameter)
        Me.tabPrint.Controls.Add(Me.tabDisplayFormat)
        Me.tabPrint.Controls.Add(Me.tabAscii)
        Me.tabPrint.Controls.Add(Me.tabPrinter)
        Me.tabPrint.Controls.Add(Me.tabBasic)
        Me.tabPrint.Controls.Add(Me.tabTokens)
        Me.tabPrint.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabPrint.Location = New System.Drawing.Point(0, 0)
        Me.tabPrint.Name = "tabPrint"
        Me.tabPrint.SelectedIndex = 0
        Me.tabPrint.Size = New System.Drawing.Size(385, 616)
        Me.tabPrint.TabIndex = 10
        Me.tabPrint.Visible = False
        '
        'tabFormat
        '
        Me.tabFormat.Controls.Add(Me.cboLanguage)
        Me.tabFormat.Controls.Add(Me.lblLanguage)
        Me.tabFormat.Controls.Add(Me.chkRaw)
        Me.tabFormat.Controls.Add(Me.cboTerminator)
        Me.tabFormat.Controls.Add(Me.lblTerm)
        Me.tabFormat.Controls.Add(Me.btnFormatHelp)
        Me.tabFormat.Controls.Add(Me.cboPrinter)
        Me.tabFormat.Controls.Add(Me.lblPrinter)
        Me.tabFormat.Controls.Add(Me.txtNumber)
        Me.tabFormat.Controls.Add(Me.lblFormatNo)
        Me.tabFormat.Controls.Add(Me.txtNotes)
        Me.tabFormat.Controls.Add(Me.txtName)
        Me.tabFormat.Controls.Add(Me.lblNotes)
        Me.tabFormat.Controls.Add(Me.lblName)
        Me.tabFormat.Location = New System.Drawing.Point(4, 22)
        Me.tabFormat.Name = "tabFormat"
        Me.tabFormat.Padding = New System.Windows.Forms.Padding(3)
        Me.tabFormat.Size = New System.Drawing.Size(377, 590)
        Me.tabFormat.TabIndex = 3
        Me.tabFormat.Text = DTXT_PROPERTY
        Me.tabFormat.UseVisualStyleBackColor = True
        '
        'cboLanguage
        '
        Me.cboLanguage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLanguage.FormattingEnabled = True
        Me.cboLanguage.Location = New System.Drawing.Point(6, 193)
        Me.cboLanguage.MaxDropDownItems = 12
        Me.cboLanguage.Name = "cboLanguage"
        Me.cboLanguage.Size = New System.Drawing.Size(365, 21)
        Me.cboLanguage.TabIndex = 39
        '
        'lblLanguage
        '
        Me.lblLanguage.Location = New System.Drawing.Point(6, 174)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(337, 16)
        Me.lblLanguage.TabIndex = 48
        Me.lblLanguage.Text = DTXT_CHARSET
        '
        'chkRaw
        '
        Me.chkRaw.AutoSize = True
        Me.chkRaw.Location = New System.Drawing.Point(6, 282)
        Me.chkRaw.Name = "chkRaw"
        Me.chkRaw.Size = New System.Drawing.Size(168, 17)
        Me.chkRaw.TabIndex = 41
        Me.chkRaw.Text = DTXT_PRN_NO_VARDATA
        Me.chkRaw.UseVisualStyleBackColor = True
        '
        'cboTerminator
        '
        Me.cboTerminator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboTerminator.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTerminator.FormattingEnabled = True
        Me.cboTerminator.Location = New System.Drawing.Point(6, 247)
        Me.cboTerminator.Name = "cboTerminator"
        Me.cboTerminator.Size = New System.Drawing.Size(365, 21)
        Me.cboTerminator.TabIndex = 40
        '
        'lblTerm
        '
        Me.lblTerm.Location = New System.Drawing.Point(3, 228)
        Me.lblTerm.Name = "lblTerm"
        Me.lblTerm.Size = New System.Drawing.Size(337, 16)
        Me.lblTerm.TabIndex = 45
        Me.lblTerm.Text = "New line terminator"
        '
        'btnFormatHelp
        '
        Me.btnFormatHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFormatHelp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnFormatHelp.ForeColor = System.Drawing.SystemColors.ButtonFace
        Me.btnFormatHelp.Image = CType(resources.GetObject("btnFormatHelp.Image"), System.Drawing.Image)
        Me.btnFormatHelp.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnFormatHelp.Location = New System.Drawing.Point(346, 57)
        Me.btnFormatHelp.Name = "btnFormatHelp"
        Me.btnFormatHelp.Size = New System.Drawing.Size(25, 25)
        Me.btnFormatHelp.TabIndex = 37
        Me.btnFormatHelp.UseVisualStyleBackColor = True
        '
        'cboPrinter
        '
        Me.cboPrinter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboPrinter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPrinter.FormattingEnabled = True
        Me.cboPrinter.Location = New System.Drawing.Point(6, 139)
        Me.cboPrinter.Name = "cboPrinter"
        Me.cboPrinter.Size = New System.Drawing.Size(365, 21)
        Me.cboPrinter.TabIndex = 38
        '
        'lblPrinter
        '
        Me.lblPrinter.Location = New System.Drawing.Point(6, 120)
        Me.lblPrinter.Name = "lblPrinter"
        Me.lblPrinter.Size = New System.Drawing.Size(337, 16)
        Me.lblPrinter.TabIndex = 42
        Me.lblPrinter.Text = DTXT_PRN_PRINTER
        '
        'txtNumber
        '
        Me.txtNumber.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNumber.Location = New System.Drawing.Point(6, 85)
        Me.txtNumber.MaxLength = 50
        Me.txtNumber.Name = "txtNumber"
        Me.txtNumber.Size = New System.Drawing.Size(365, 20)
        Me.txtNumber.TabIndex = 37
        '
        'lblFormatNo
        '
        Me.lblFormatNo.Location = New System.Drawing.Point(6, 66)
        Me.lblFormatNo.Name = "lblFormatNo"
        Me.lblFormatNo.Size = New System.Drawing.Size(306, 16)
        Me.lblFormatNo.TabIndex = 40
        Me.lblFormatNo.Text = "Print Format Number(s)"
        '
        'txtNotes
        '
        Me.txtNotes.AcceptsReturn = True
        Me.txtNotes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNotes.Location = New System.Drawing.Point(6, 334)
        Me.txtNotes.MaxLength = 32000
        Me.txtNotes.Multiline = True
        Me.txtNotes.Name = "txtNotes"
        Me.txtNotes.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtNotes.Size = New System.Drawing.Size(365, 170)
        Me.txtNotes.TabIndex = 42
        '
        'txtName
        '
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.Location = New System.Drawing.Point(6, 31)
        Me.txtName.MaxLength = 200
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(365, 20)
        Me.txtName.TabIndex = 36
        '
        'lblNotes
        '
        Me.lblNotes.Location = New System.Drawing.Point(6, 315)
        Me.lblNotes.Name = "lblNotes"
        Me.lblNotes.Size = New System.Drawing.Size(337, 16)
        Me.lblNotes.TabIndex = 39
        Me.lblNotes.Text = DTXT_DB_NOTES
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(6, 12)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(337, 16)
        Me.lblName.TabIndex = 37
        Me.lblName.Text = DTXT_DB_NAME
        '
        'tabVariable
        '
        Me.tabVariable.Controls.Add(Me.btnPrintData)
        Me.tabVariable.Controls.Add(Me.chkFilterData)
        Me.tabVariable.Controls.Add(Me.btnInsert)
        Me.tabVariable.Controls.Add(Me.btnFind)
        Me.tabVariable.Controls.Add(Me.txtSearch)
        Me.tabVariable.Controls.Add(Me.txtExample)
        Me.tabVariable.Controls.Add(Me.lblExample)
        Me.tabVariable.Controls.Add(Me.lstVarData)
        Me.tabVariable.Location = New System.Drawing.Point(4, 22)
        Me.tabVariable.Name = "tabVariable"
        Me.tabVariable.Padding = New System.Windows.Forms.Padding(3)
        Me.tabVariable.Size = New System.Drawing.Size(377, 590)
        Me.tabVariable.TabIndex = 0
        Me.tabVariable.Text = DTXT_VARIABLE_DATA
        Me.tabVariable.UseVisualStyleBackColor = True
        '
        'btnPrintData
        '
        Me.btnPrintData.Location = New System.Drawing.Point(6, 233)
        Me.btnPrintData.Name = "btnPrintData"
        Me.btnPrintData.Size = New System.Drawing.Size(75, 25)
        Me.btnPrintData.TabIndex = 15
        Me.btnPrintData.Text = DTXT_TABLE_PRINT
        Me.btnPrintData.UseVisualStyleBackColor = True
        '
        'chkFilterData
        '
        Me.chkFilterData.AutoSize = True
        Me.chkFilterData.Location = New System.Drawing.Point(6, 264)
        Me.chkFilterData.Name = "chkFilterData"
        Me.chkFilterData.Size = New System.Drawing.Size(48, 17)
        Me.chkFilterData.TabIndex = 14
        Me.chkFilterData.Text = DTXT_FILTER_DATA
        Me.chkFilterData.UseVisualStyleBackColor = True
        '
        'btnInsert
        '
        Me.btnInsert.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInsert.Location = New System.Drawing.Point(296, 233)
        Me.btnInsert.Name = "btnInsert"
        Me.btnInsert.Size = New System.Drawing.Size(75, 25)
        Me.btnInsert.TabIndex = 1
        Me.btnInsert.Text = DTXT_INSERT_VD
        Me.btnInsert.UseVisualStyleBackColor = True
        '
        'btnFind
        '
        Me.btnFind.Location = New System.Drawing.Point(296, 313)
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Size = New System.Drawing.Size(75, 25)
        Me.btnFind.TabIndex = 3
        Me.btnFind.Text = DTXT_FIND
        Me.btnFind.UseVisualStyleBackColor = True
        Me.btnFind.Visible = False
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.Location = New System.Drawing.Point(6, 287)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(365, 20)
        Me.txtSearch.TabIndex = 2
        '
        'txtExample
        '
        Me.txtExample.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtExample.BackColor = System.Drawing.SystemColors.Info
        Me.txtExample.Location = New System.Drawing.Point(6, 370)
        Me.txtExample.Name = "txtExample"
        Me.txtExample.Size = New System.Drawing.Size(365, 20)
        Me.txtExample.TabIndex = 4
        '
        'lblExample
        '
        Me.lblExample.AutoSize = True
        Me.lblExample.Location = New System.Drawing.Point(6, 354)
        Me.lblExample.Name = "lblExample"
        Me.lblExample.Size = New System.Drawing.Size(47, 13)
        Me.lblExample.TabIndex = 1
        Me.lblExample.Text = DTXT_EXAMPLE
        '
        'lstVarData
        '
        Me.lstVarData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstVarData.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colValue, Me.colDescription})
        Me.lstVarData.FullRowSelect = True
        Me.lstVarData.HideSelection = False
        Me.lstVarData.Location = New System.Drawing.Point(6, 12)
        Me.lstVarData.MultiSelect = False
        Me.lstVarData.Name = "lstVarData"
        Me.lstVarData.Size = New System.Drawing.Size(365, 215)
        Me.lstVarData.TabIndex = 0
        Me.lstVarData.UseCompatibleStateImageBehavior = False
        Me.lstVarData.View = System.Windows.Forms.View.Details
        '
        'colValue
        '
        Me.colValue.Text = DTXT_SUP_VALUE
        '
        'colDescription
        '
        Me.colDescription.Text = "Description"
        Me.colDescription.Width = 240
        '
        'tabParameter
        '
        Me.tabParameter.Controls.Add(Me.btnPrintDataVariables)
        Me.tabParameter.Controls.Add(Me.chkFilterDataPar)
        Me.tabParameter.Controls.Add(Me.wbrParameterHelp)
        Me.tabParameter.Controls.Add(Me.btnInsertPar)
        Me.tabParameter.Controls.Add(Me.lblParameterHelp)
        Me.tabParameter.Controls.Add(Me.txtParameter)
        Me.tabParameter.Controls.Add(Me.lblParameter)
        Me.tabParameter.Controls.Add(Me.btnFindPar)
        Me.tabParameter.Controls.Add(Me.txtSearchPar)
        Me.tabParameter.Controls.Add(Me.lstVarDataParam)
        Me.tabParameter.Location = New System.Drawing.Point(4, 22)
        Me.tabParameter.Name = "tabParameter"
        Me.tabParameter.Padding = New System.Windows.Forms.Padding(3)
        Me.tabParameter.Size = New System.Drawing.Size(377, 590)
        Me.tabParameter.TabIndex = 1
        Me.tabParameter.Text = DTXT_VARIABLE_PARAM_DATA
        Me.tabParameter.UseVisualStyleBackColor = True
        '
        'btnPrintDataVariables
        '
        Me.btnPrintDataVariables.Location = New System.Drawing.Point(6, 233)
        Me.btnPrintDataVariables.Name = "btnPrintDataVariables"
        Me.btnPrintDataVariables.Size = New System.Drawing.Size(75, 25)
        Me.btnPrintDataVariables.TabIndex = 14
        Me.btnPrintDataVariables.Text = DTXT_TABLE_PRINT
        Me.btnPrintDataVariables.UseVisualStyleBackColor = True
        '
        'chkFilterDataPar
        '
        Me.chkFilterDataPar.AutoSize = True
        Me.chkFilterDataPar.Location = New System.Drawing.Point(6, 264)
        Me.chkFilterDataPar.Name = "chkFilterDataPar"
        Me.chkFilterDataPar.Size = New System.Drawing.Size(48, 17)
        Me.chkFilterDataPar.TabIndex = 13
        Me.chkFilterDataPar.Text = DTXT_FILTER_DATA
        Me.chkFilterDataPar.UseVisualStyleBackColor = True
        '
        'wbrParameterHelp
        '
        Me.wbrParameterHelp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.wbrParameterHelp.Location = New System.Drawing.Point(6, 344)
        Me.wbrParameterHelp.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbrParameterHelp.Name = "wbrParameterHelp"
        Me.wbrParameterHelp.Size = New System.Drawing.Size(365, 235)
        Me.wbrParameterHelp.TabIndex = 6
        '
        'btnInsertPar
        '
        Me.btnInsertPar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInsertPar.Location = New System.Drawing.Point(296, 233)
        Me.btnInsertPar.Name = "btnInsertPar"
        Me.btnInsertPar.Size = New System.Drawing.Size(75, 25)
        Me.btnInsertPar.TabIndex = 2
        Me.btnInsertPar.Text = DTXT_INSERT_VD
        Me.btnInsertPar.UseVisualStyleBackColor = True
        '
        'lblParameterHelp
        '
        Me.lblParameterHelp.AutoSize = True
        Me.lblParameterHelp.Location = New System.Drawing.Point(6, 322)
        Me.lblParameterHelp.Name = "lblParameterHelp"
        Me.lblParameterHelp.Size = New System.Drawing.Size(84, 13)
        Me.lblParameterHelp.TabIndex = 12
        Me.lblParameterHelp.Text = DTXT_PARAMETER_VALUE
        '
        'txtParameter
        '
        Me.txtParameter.Location = New System.Drawing.Point(6, 360)
        Me.txtParameter.Name = "txtParameter"
        Me.txtParameter.Size = New System.Drawing.Size(337, 20)
        Me.txtParameter.TabIndex = 5
        Me.txtParameter.Visible = False
        '
        'lblParameter
        '
        Me.lblParameter.AutoSize = True
        Me.lblParameter.Location = New System.Drawing.Point(6, 344)
        Me.lblParameter.Name = "lblParameter"
        Me.lblParameter.Size = New System.Drawing.Size(55, 13)
        Me.lblParameter.TabIndex = 9
        Me.lblParameter.Text = DTXT_PARAMETER
        Me.lblParameter.Visible = False
        '
        'btnFindPar
        '
        Me.btnFindPar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFindPar.Location = New System.Drawing.Point(296, 313)
        Me.btnFindPar.Name = "btnFindPar"
        Me.btnFindPar.Size = New System.Drawing.Size(75, 25)
        Me.btnFindPar.TabIndex = 4
        Me.btnFindPar.Text = DTXT_FIND
        Me.btnFindPar.UseVisualStyleBackColor = True
        Me.btnFindPar.Visible = False
        '
        'txtSearchPar
        '
        Me.txtSearchPar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearchPar.Location = New System.Drawing.Point(6, 287)
        Me.txtSearchPar.Name = "txtSearchPar"
        Me.txtSearchPar.Size = New System.Drawing.Size(365, 20)
        Me.txtSearchPar.TabIndex = 3
        '
        'lstVarDataParam
        '
        Me.lstVarDataParam.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstVarDataParam.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lstVarDataParam.FullRowSelect = True
        Me.lstVarDataParam.HideSelection = False
        Me.lstVarDataParam.Location = New System.Drawing.Point(6, 12)
        Me.lstVarDataParam.MultiSelect = False
        Me.lstVarDataParam.Name = "lstVarDataParam"
        Me.lstVarDataParam.Size = New System.Drawing.Size(365, 215)
        Me.lstVarDataParam.TabIndex = 1
        Me.lstVarDataParam.UseCompatibleStateImageBehavior = False
        Me.lstVarDataParam.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = DTXT_SUP_VALUE
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Description"
        Me.ColumnHeader2.Width = 240
        '
        'tabDisplayFormat
        '
        Me.tabDisplayFormat.Controls.Add(Me.wbrDisplayHelp)
        Me.tabDisplayFormat.Controls.Add(Me.btnInsertDisplay)
        Me.tabDisplayFormat.Controls.Add(Me.lblDisplayHelp)
        Me.tabDisplayFormat.Controls.Add(Me.btnFindDisplay)
        Me.tabDisplayFormat.Controls.Add(Me.txtSearchDisplay)
        Me.tabDisplayFormat.Controls.Add(Me.lblSearchDisplay)
        Me.tabDisplayFormat.Controls.Add(Me.lstDisplayFormat)
        Me.tabDisplayFormat.Location = New System.Drawing.Point(4, 22)
        Me.tabDisplayFormat.Name = "tabDisplayFormat"
        Me.tabDisplayFormat.Padding = New System.Windows.Forms.Padding(3)
        Me.tabDisplayFormat.Size = New System.Drawing.Size(377, 590)
        Me.tabDisplayFormat.TabIndex = 5
        Me.tabDisplayFormat.Text = DTXT_DISPLAY_COMMAND_DATA
        Me.tabDisplayFormat.UseVisualStyleBackColor = True
        '
        'wbrDisplayHelp
        '
        Me.wbrDisplayHelp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.wbrDisplayHelp.Location = New System.Drawing.Point(6, 344)
        Me.wbrDisplayHelp.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbrDisplayHelp.Name = "wbrDisplayHelp"
        Me.wbrDisplayHelp.Size = New System.Drawing.Size(365, 235)
        Me.wbrDisplayHelp.TabIndex = 17
        '
        'btnInsertDisplay
        '
        Me.btnInsertDisplay.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInsertDisplay.Location = New System.Drawing.Point(296, 230)
        Me.btnInsertDisplay.Name = "btnInsertDisplay"
        Me.btnInsertDisplay.Size = New System.Drawing.Size(75, 25)
        Me.btnInsertDisplay.TabIndex = 14
        Me.btnInsertDisplay.Text = DTXT_INSERT_VD
        Me.btnInsertDisplay.UseVisualStyleBackColor = True
        '
        'lblDisplayHelp
        '
        Me.lblDisplayHelp.AutoSize = True
        Me.lblDisplayHelp.Location = New System.Drawing.Point(6, 344)
        Me.lblDisplayHelp.Name = "lblDisplayHelp"
        Me.lblDisplayHelp.Size = New System.Drawing.Size(29, 13)
        Me.lblDisplayHelp.TabIndex = 19
        Me.lblDisplayHelp.Text = DTXT_HELP
        '
        'btnFindDisplay
        '
        Me.btnFindDisplay.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFindDisplay.Location = New System.Drawing.Point(296, 306)
        Me.btnFindDisplay.Name = "btnFindDisplay"
        Me.btnFindDisplay.Size = New System.Drawing.Size(75, 25)
        Me.btnFindDisplay.TabIndex = 16
        Me.btnFindDisplay.Text = DTXT_FIND
        Me.btnFindDisplay.UseVisualStyleBackColor = True
        '
        'txtSearchDisplay
        '
        Me.txtSearchDisplay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearchDisplay.Location = New System.Drawing.Point(6, 280)
        Me.txtSearchDisplay.Name = "txtSearchDisplay"
        Me.txtSearchDisplay.Size = New System.Drawing.Size(365, 20)
        Me.txtSearchDisplay.TabIndex = 15
        '
        'lblSearchDisplay
        '
        Me.lblSearchDisplay.AutoSize = True
        Me.lblSearchDisplay.Location = New System.Drawing.Point(6, 264)
        Me.lblSearchDisplay.Name = "lblSearchDisplay"
        Me.lblSearchDisplay.Size = New System.Drawing.Size(106, 13)
        Me.lblSearchDisplay.TabIndex = 18
        Me.lblSearchDisplay.Text = DTXT_SEARCH_DESC
        '
        'lstDisplayFormat
        '
        Me.lstDisplayFormat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstDisplayFormat.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader3, Me.ColumnHeader4})
        Me.lstDisplayFormat.FullRowSelect = True
        Me.lstDisplayFormat.HideSelection = False
        Me.lstDisplayFormat.Location = New System.Drawing.Point(6, 9)
        Me.lstDisplayFormat.MultiSelect = False
        Me.lstDisplayFormat.Name = "lstDisplayFormat"
        Me.lstDisplayFormat.Size = New System.Drawing.Size(365, 215)
        Me.lstDisplayFormat.TabIndex = 13
        Me.lstDisplayFormat.UseCompatibleStateImageBehavior = False
        Me.lstDisplayFormat.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = DTXT_DISPLAY_COMMAND
        Me.ColumnHeader3.Width = 80
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Description"
        Me.ColumnHeader4.Width = 220
        '
        'tabAscii
        '
        Me.tabAscii.Controls.Add(Me.btnNextAsciiPage)
        Me.tabAscii.Controls.Add(Me.btnPrevAsciiPage)
        Me.tabAscii.Controls.Add(Me.btnInsertAscii)
        Me.tabAscii.Controls.Add(Me.lstAscii)
        Me.tabAscii.Location = New System.Drawing.Point(4, 22)
        Me.tabAscii.Name = "tabAscii"
        Me.tabAscii.Padding = New System.Windows.Forms.Padding(3)
        Me.tabAscii.Size = New System.Drawing.Size(377, 590)
        Me.tabAscii.TabIndex = 2
        Me.tabAscii.Text = "Ascii"
        Me.tabAscii.UseVisualStyleBackColor = True
        '
        'btnNextAsciiPage
        '
        Me.btnNextAsciiPage.Location = New System.Drawing.Point(87, 458)
        Me.btnNextAsciiPage.Name = "btnNextAsciiPage"
        Me.btnNextAsciiPage.Size = New System.Drawing.Size(75, 25)
        Me.btnNextAsciiPage.TabIndex = 4
        Me.btnNextAsciiPage.Text = ">>"
        Me.btnNextAsciiPage.UseVisualStyleBackColor = True
        Me.btnNextAsciiPage.Visible = False
        '
        'btnPrevAsciiPage
        '
        Me.btnPrevAsciiPage.Location = New System.Drawing.Point(6, 458)
        Me.btnPrevAsciiPage.Name = "btnPrevAsciiPage"
        Me.btnPrevAsciiPage.Size = New System.Drawing.Size(75, 25)
        Me.btnPrevAsciiPage.TabIndex = 3
        Me.btnPrevAsciiPage.Text = "<<"
        Me.btnPrevAsciiPage.UseVisualStyleBackColor = True
        Me.btnPrevAsciiPage.Visible = False
        '
        'btnInsertAscii
        '
        Me.btnInsertAscii.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInsertAscii.Location = New System.Drawing.Point(296, 458)
        Me.btnInsertAscii.Name = "btnInsertAscii"
        Me.btnInsertAscii.Size = New System.Drawing.Size(75, 25)
        Me.btnInsertAscii.TabIndex = 5
        Me.btnInsertAscii.Text = DTXT_INSERT_VD
        Me.btnInsertAscii.UseVisualStyleBackColor = True
        '
        'lstAscii
        '
        Me.lstAscii.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstAscii.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colChar, Me.colDecValue, Me.colHex})
        Me.lstAscii.FullRowSelect = True
        Me.lstAscii.HideSelection = False
        Me.lstAscii.Location = New System.Drawing.Point(6, 12)
        Me.lstAscii.MultiSelect = False
        Me.lstAscii.Name = "lstAscii"
        Me.lstAscii.Size = New System.Drawing.Size(365, 440)
        Me.lstAscii.SmallImageList = Me.imlAscii
        Me.lstAscii.TabIndex = 2
        Me.lstAscii.UseCompatibleStateImageBehavior = False
        Me.lstAscii.View = System.Windows.Forms.View.Details
        '
        'colChar
        '
        Me.colChar.Text = "Char"
        '
        'colDecValue
        '
        Me.colDecValue.Text = DTXT_DECIMAL_VALUE
        Me.colDecValue.Width = 120
        '
        'colHex
        '
        Me.colHex.Text = DTXT_HEX_VALUE
        Me.colHex.Width = 120
        '
        'tabPrinter
        '
        Me.tabPrinter.Controls.Add(Me.grpPrinterFeatures)
        Me.tabPrinter.Controls.Add(Me.btnInsertCommand)
        Me.tabPrinter.Controls.Add(Me.lstPrinterCommands)
        Me.tabPrinter.Controls.Add(Me.lblSelectedPrinter)
        Me.tabPrinter.Location = New System.Drawing.Point(4, 22)
        Me.tabPrinter.Name = "tabPrinter"
        Me.tabPrinter.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPrinter.Size = New System.Drawing.Size(377, 590)
        Me.tabPrinter.TabIndex = 4
        Me.tabPrinter.Text = DTXT_PRN_PRINTER
        Me.tabPrinter.UseVisualStyleBackColor = True
        '
        'grpPrinterFeatures
        '
        Me.grpPrinterFeatures.Controls.Add(Me.chkLF)
        Me.grpPrinterFeatures.Controls.Add(Me.chkCR)
        Me.grpPrinterFeatures.Controls.Add(Me.cboPrinterColumns)
        Me.grpPrinterFeatures.Controls.Add(Me.lblInch)
        Me.grpPrinterFeatures.Controls.Add(Me.txtPaperWidthValueInch)
        Me.grpPrinterFeatures.Controls.Add(Me.lblmm)
        Me.grpPrinterFeatures.Controls.Add(Me.txtPaperWidthValuemm)
        Me.grpPrinterFeatures.Controls.Add(Me.txtDpiValue)
        Me.grpPrinterFeatures.Controls.Add(Me.lblNewLineChars)
        Me.grpPrinterFeatures.Controls.Add(Me.lblColumns)
        Me.grpPrinterFeatures.Controls.Add(Me.lblPaperWidth)
        Me.grpPrinterFeatures.Controls.Add(Me.lblDPI)
        Me.grpPrinterFeatures.Location = New System.Drawing.Point(6, 315)
        Me.grpPrinterFeatures.Name = "grpPrinterFeatures"
        Me.grpPrinterFeatures.Size = New System.Drawing.Size(337, 137)
        Me.grpPrinterFeatures.TabIndex = 20
        Me.grpPrinterFeatures.TabStop = False
        Me.grpPrinterFeatures.Text = "Printer Features"
        '
        'chkLF
        '
        Me.chkLF.AutoSize = True
        Me.chkLF.Location = New System.Drawing.Point(192, 104)
        Me.chkLF.Name = "chkLF"
        Me.chkLF.Size = New System.Drawing.Size(38, 17)
        Me.chkLF.TabIndex = 7
        Me.chkLF.Text = "LF"
        Me.chkLF.UseVisualStyleBackColor = True
        '
        'chkCR
        '
        Me.chkCR.AutoSize = True
        Me.chkCR.Location = New System.Drawing.Point(136, 104)
        Me.chkCR.Name = "chkCR"
        Me.chkCR.Size = New System.Drawing.Size(41, 17)
        Me.chkCR.TabIndex = 6
        Me.chkCR.Text = "CR"
        Me.chkCR.UseVisualStyleBackColor = True
        '
        'cboPrinterColumns
        '
        Me.cboPrinterColumns.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPrinterColumns.FormattingEnabled = True
        Me.cboPrinterColumns.Location = New System.Drawing.Point(136, 75)
        Me.cboPrinterColumns.Name = "cboPrinterColumns"
        Me.cboPrinterColumns.Size = New System.Drawing.Size(180, 21)
        Me.cboPrinterColumns.TabIndex = 5
        '
        'lblInch
        '
        Me.lblInch.AutoSize = True
        Me.lblInch.Location = New System.Drawing.Point(289, 53)
        Me.lblInch.Name = "lblInch"
        Me.lblInch.Size = New System.Drawing.Size(27, 13)
        Me.lblInch.TabIndex = 30
        Me.lblInch.Text = "inch"
        '
        'txtPaperWidthValueInch
        '
        Me.txtPaperWidthValueInch.BackColor = System.Drawing.SystemColors.Info
        Me.txtPaperWidthValueInch.Location = New System.Drawing.Point(227, 50)
        Me.txtPaperWidthValueInch.Name = "txtPaperWidthValueInch"
        Me.txtPaperWidthValueInch.ReadOnly = True
        Me.txtPaperWidthValueInch.Size = New System.Drawing.Size(56, 20)
        Me.txtPaperWidthValueInch.TabIndex = 29
        '
        'lblmm
        '
        Me.lblmm.AutoSize = True
        Me.lblmm.Location = New System.Drawing.Point(198, 53)
        Me.lblmm.Name = "lblmm"
        Me.lblmm.Size = New System.Drawing.Size(23, 13)
        Me.lblmm.TabIndex = 28
        Me.lblmm.Text = "mm"
        '
        'txtPaperWidthValuemm
        '
        Me.txtPaperWidthValuemm.BackColor = System.Drawing.SystemColors.Info
        Me.txtPaperWidthValuemm.Location = New System.Drawing.Point(136, 50)
        Me.txtPaperWidthValuemm.Name = "txtPaperWidthValuemm"
        Me.txtPaperWidthValuemm.ReadOnly = True
        Me.txtPaperWidthValuemm.Size = New System.Drawing.Size(56, 20)
        Me.txtPaperWidthValuemm.TabIndex = 27
        '
        'txtDpiValue
        '
        Me.txtDpiValue.BackColor = System.Drawing.SystemColors.Info
        Me.txtDpiValue.Location = New System.Drawing.Point(136, 23)
        Me.txtDpiValue.Name = "txtDpiValue"
        Me.txtDpiValue.ReadOnly = True
        Me.txtDpiValue.Size = New System.Drawing.Size(180, 20)
        Me.txtDpiValue.TabIndex = 26
        '
        'lblNewLineChars
        '
        Me.lblNewLineChars.AutoSize = True
        Me.lblNewLineChars.Location = New System.Drawing.Point(6, 105)
        Me.lblNewLineChars.Name = "lblNewLineChars"
        Me.lblNewLineChars.Size = New System.Drawing.Size(104, 13)
        Me.lblNewLineChars.TabIndex = 23
        Me.lblNewLineChars.Text = "New line characters:"
        '
        'lblColumns
        '
        Me.lblColumns.AutoSize = True
        Me.lblColumns.Location = New System.Drawing.Point(6, 78)
        Me.lblColumns.Name = "lblColumns"
        Me.lblColumns.Size = New System.Drawing.Size(50, 13)
        Me.lblColumns.TabIndex = 22
        Me.lblColumns.Text = "Columns:"
        '
        'lblPaperWidth
        '
        Me.lblPaperWidth.AutoSize = True
        Me.lblPaperWidth.Location = New System.Drawing.Point(6, 53)
        Me.lblPaperWidth.Name = "lblPaperWidth"
        Me.lblPaperWidth.Size = New System.Drawing.Size(66, 13)
        Me.lblPaperWidth.TabIndex = 21
        Me.lblPaperWidth.Text = "Paper width:"
        '
        'lblDPI
        '
        Me.lblDPI.AutoSize = True
        Me.lblDPI.Location = New System.Drawing.Point(6, 26)
        Me.lblDPI.Name = "lblDPI"
        Me.lblDPI.Size = New System.Drawing.Size(98, 13)
        Me.lblDPI.TabIndex = 20
        Me.lblDPI.Text = "DPI (dots per inch):"
        '
        'btnInsertCommand
        '
        Me.btnInsertCommand.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInsertCommand.Location = New System.Drawing.Point(296, 262)
        Me.btnInsertCommand.Name = "btnInsertCommand"
        Me.btnInsertCommand.Size = New System.Drawing.Size(75, 25)
        Me.btnInsertCommand.TabIndex = 4
        Me.btnInsertCommand.Text = DTXT_INSERT_VD
        Me.btnInsertCommand.UseVisualStyleBackColor = True
        '
        'lstPrinterCommands
        '
        Me.lstPrinterCommands.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstPrinterCommands.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colCommands, Me.colFormat})
        Me.lstPrinterCommands.FullRowSelect = True
        Me.lstPrinterCommands.HideSelection = False
        Me.lstPrinterCommands.Location = New System.Drawing.Point(6, 37)
        Me.lstPrinterCommands.MultiSelect = False
        Me.lstPrinterCommands.Name = "lstPrinterCommands"
        Me.lstPrinterCommands.Size = New System.Drawing.Size(365, 219)
        Me.lstPrinterCommands.TabIndex = 3
        Me.lstPrinterCommands.UseCompatibleStateImageBehavior = False
        Me.lstPrinterCommands.View = System.Windows.Forms.View.Details
        '
        'colCommands
        '
        Me.colCommands.Text = DTXT_PRN_COMMANDS
        Me.colCommands.Width = 200
        '
        'colFormat
        '
        Me.colFormat.Text = DTXT_PRN_CMD_FORMAT
        Me.colFormat.Width = 100
        '
        'lblSelectedPrinter
        '
        Me.lblSelectedPrinter.AutoSize = True
        Me.lblSelectedPrinter.Location = New System.Drawing.Point(6, 12)
        Me.lblSelectedPrinter.Name = "lblSelectedPrinter"
        Me.lblSelectedPrinter.Size = New System.Drawing.Size(40, 13)
        Me.lblSelectedPrinter.TabIndex = 0
        Me.lblSelectedPrinter.Text = "Printer:"
        '
        'tabBasic
        '
        Me.tabBasic.Controls.Add(Me.btnPrintBasic)
        Me.tabBasic.Controls.Add(Me.lblIncompatible)
        Me.tabBasic.Controls.Add(Me.btnBasicManual)
        Me.tabBasic.Controls.Add(Me.lblBasicVersion)
        Me.tabBasic.Controls.Add(Me.chkBasicFilter)
        Me.tabBasic.Controls.Add(Me.txtBasicFilter)
        Me.tabBasic.Controls.Add(Me.wbrBasicHelp)
        Me.tabBasic.Controls.Add(Me.btnInsertBasic)
        Me.tabBasic.Controls.Add(Me.lblBasicHelp)
        Me.tabBasic.Controls.Add(Me.lstBasic)
        Me.tabBasic.Location = New System.Drawing.Point(4, 22)
        Me.tabBasic.Name = "tabBasic"
        Me.tabBasic.Padding = New System.Windows.Forms.Padding(3)
        Me.tabBasic.Size = New System.Drawing.Size(377, 590)
        Me.tabBasic.TabIndex = 6
        Me.tabBasic.Text = DTXT_BASIC_FUNCTIONS_TAB
        Me.tabBasic.UseVisualStyleBackColor = True
        '
        'btnPrintBasic
        '
        Me.btnPrintBasic.Location = New System.Drawing.Point(6, 230)
        Me.btnPrintBasic.Name = "btnPrintBasic"
        Me.btnPrintBasic.Size = New System.Drawing.Size(75, 25)
        Me.btnPrintBasic.TabIndex = 32
        Me.btnPrintBasic.Text = DTXT_TABLE_PRINT
        Me.btnPrintBasic.UseVisualStyleBackColor = True
        '
        'lblIncompatible
        '
        Me.lblIncompatible.AutoSize = True
        Me.lblIncompatible.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIncompatible.Location = New System.Drawing.Point(6, 337)
        Me.lblIncompatible.Name = "lblIncompatible"
        Me.lblIncompatible.Size = New System.Drawing.Size(212, 13)
        Me.lblIncompatible.TabIndex = 31
        Me.lblIncompatible.Text = DTXT_BASIC_INCOMPATIBLE
        '
        'btnBasicManual
        '
        Me.btnBasicManual.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBasicManual.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBasicManual.Location = New System.Drawing.Point(296, 320)
        Me.btnBasicManual.Name = "btnBasicManual"
        Me.btnBasicManual.Size = New System.Drawing.Size(75, 34)
        Me.btnBasicManual.TabIndex = 30
        Me.btnBasicManual.Text = DTXT_BASIC_MANUAL
        Me.btnBasicManual.UseVisualStyleBackColor = True
        '
        'lblBasicVersion
        '
        Me.lblBasicVersion.AutoSize = True
        Me.lblBasicVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBasicVersion.Location = New System.Drawing.Point(6, 320)
        Me.lblBasicVersion.Name = "lblBasicVersion"
        Me.lblBasicVersion.Size = New System.Drawing.Size(212, 16)
        Me.lblBasicVersion.TabIndex = 29
        Me.lblBasicVersion.Text = "Basic interpreter version: 2.00"
        '
        'chkBasicFilter
        '
        Me.chkBasicFilter.AutoSize = True
        Me.chkBasicFilter.Location = New System.Drawing.Point(6, 264)
        Me.chkBasicFilter.Name = "chkBasicFilter"
        Me.chkBasicFilter.Size = New System.Drawing.Size(48, 17)
        Me.chkBasicFilter.TabIndex = 28
        Me.chkBasicFilter.Text = DTXT_FILTER_DATA
        Me.chkBasicFilter.UseVisualStyleBackColor = True
        '
        'txtBasicFilter
        '
        Me.txtBasicFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBasicFilter.Location = New System.Drawing.Point(6, 287)
        Me.txtBasicFilter.Name = "txtBasicFilter"
        Me.txtBasicFilter.Size = New System.Drawing.Size(365, 20)
        Me.txtBasicFilter.TabIndex = 27
        '
        'wbrBasicHelp
        '
        Me.wbrBasicHelp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.wbrBasicHelp.Location = New System.Drawing.Point(6, 378)
        Me.wbrBasicHelp.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbrBasicHelp.Name = "wbrBasicHelp"
        Me.wbrBasicHelp.Size = New System.Drawing.Size(365, 198)
        Me.wbrBasicHelp.TabIndex = 24
        '
        'btnInsertBasic
        '
        Me.btnInsertBasic.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInsertBasic.Location = New System.Drawing.Point(296, 230)
        Me.btnInsertBasic.Name = "btnInsertBasic"
        Me.btnInsertBasic.Size = New System.Drawing.Size(75, 25)
        Me.btnInsertBasic.TabIndex = 21
        Me.btnInsertBasic.Text = DTXT_INSERT_VD
        Me.btnInsertBasic.UseVisualStyleBackColor = True
        '
        'lblBasicHelp
        '
        Me.lblBasicHelp.AutoSize = True
        Me.lblBasicHelp.Location = New System.Drawing.Point(6, 358)
        Me.lblBasicHelp.Name = "lblBasicHelp"
        Me.lblBasicHelp.Size = New System.Drawing.Size(29, 13)
        Me.lblBasicHelp.TabIndex = 26
        Me.lblBasicHelp.Text = DTXT_HELP
        '
        'lstBasic
        '
        Me.lstBasic.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstBasic.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader5})
        Me.lstBasic.FullRowSelect = True
        Me.lstBasic.HideSelection = False
        Me.lstBasic.Location = New System.Drawing.Point(6, 9)
        Me.lstBasic.MultiSelect = False
        Me.lstBasic.Name = "lstBasic"
        Me.lstBasic.Size = New System.Drawing.Size(365, 215)
        Me.lstBasic.TabIndex = 20
        Me.lstBasic.UseCompatibleStateImageBehavior = False
        Me.lstBasic.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = DTXT_BASIC_FUNCTIONS
        Me.ColumnHeader5.Width = 300
        '
        'tabTokens
        '
        Me.tabTokens.Controls.Add(Me.wbrTokenHelp)
        Me.tabTokens.Controls.Add(Me.btnInsertToken)
        Me.tabTokens.Controls.Add(Me.lstTokens)
        Me.tabTokens.Location = New System.Drawing.Point(4, 22)
        Me.tabTokens.Name = "tabTokens"
        Me.tabTokens.Padding = New System.Windows.Forms.Padding(3)
        Me.tabTokens.Size = New System.Drawing.Size(377, 590)
        Me.tabTokens.TabIndex = 7
        Me.tabTokens.Text = "Tokens"
        Me.tabTokens.UseVisualStyleBackColor = True
        '
        'wbrTokenHelp
        '
        Me.wbrTokenHelp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.wbrTokenHelp.Location = New System.Drawing.Point(6, 345)
        Me.wbrTokenHelp.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbrTokenHelp.Name = "wbrTokenHelp"
        Me.wbrTokenHelp.Size = New System.Drawing.Size(365, 235)
        Me.wbrTokenHelp.TabIndex = 20
        '
        'btnInsertToken
        '
        Me.btnInsertToken.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInsertToken.Location = New System.Drawing.Point(296, 231)
        Me.btnInsertToken.Name = "btnInsertToken"
        Me.btnInsertToken.Size = New System.Drawing.Size(75, 25)
        Me.btnInsertToken.TabIndex = 19
        Me.btnInsertToken.Text = DTXT_INSERT_VD
        Me.btnInsertToken.UseVisualStyleBackColor = True
        '
        'lstTokens
        '
        Me.lstTokens.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstTokens.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader6, Me.ColumnHeader7})
        Me.lstTokens.FullRowSelect = True
        Me.lstTokens.HideSelection = False
        Me.lstTokens.Location = New System.Drawing.Point(6, 10)
        Me.lstTokens.MultiSelect = False
        Me.lstTokens.Name = "lstTokens"
        Me.lstTokens.Size = New System.Drawing.Size(365, 215)
        Me.lstTokens.TabIndex = 18
        Me.lstTokens.UseCompatibleStateImageBehavior = False
        Me.lstTokens.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = DTXT_DISPLAY_COMMAND
        Me.ColumnHeader6.Width = 80
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Text = "Description"
        Me.ColumnHeader7.Width = 220
        '
        'TVData
        '
        Me.TVData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TVData.Font = New System.Drawing.Font("Arial Unicode MS", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TVData.HideSelection = False
        Me.TVData.ImageIndex = 0
        Me.TVData.ImageList = Me.ImgList
        Me.TVData.Location = New System.Drawing.Point(0, 0)
        Me.TVData.Name = "TVData"
        Me.TVData.SelectedImageIndex = 0
        Me.TVData.Size = New System.Drawing.Size(385, 616)
        Me.TVData.Sorted = True
        Me.TVData.TabIndex = 1
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.scPrint)
        Me.Panel3.Controls.Add(Me.LVData)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(0, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(766, 616)
        Me.Panel3.TabIndex = 13
        '
        'scPrint
        '
        Me.scPrint.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.scPrint.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scPrint.Location = New System.Drawing.Point(0, 0)
        Me.scPrint.Name = "scPrint"
        Me.scPrint.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scPrint.Panel1
        '
        Me.scPrint.Panel1.AutoScroll = True
        Me.scPrint.Panel1.Controls.Add(Me.SciEditor)
        Me.scPrint.Panel1.Controls.Add(Me.picRuler)
        Me.scPrint.Panel1.Controls.Add(Me.RTFData)
        '
        'scPrint.Panel2
        '
        Me.scPrint.Panel2.AutoScroll = True
        Me.scPrint.Panel2.Controls.Add(Me.Panel1)
        Me.scPrint.Size = New System.Drawing.Size(766, 616)
        Me.scPrint.SplitterDistance = 208
        Me.scPrint.TabIndex = 5
        Me.scPrint.Visible = False
        '
        'SciEditor
        '
        Me.SciEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SciEditor.Location = New System.Drawing.Point(0, 0)
        Me.SciEditor.Name = "SciEditor"
        Me.SciEditor.Size = New System.Drawing.Size(764, 206)
        Me.SciEditor.TabIndex = 8
        Me.SciEditor.Visible = False
        '
        'picRuler
        '
        Me.picRuler.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picRuler.Location = New System.Drawing.Point(0, 0)
        Me.picRuler.Name = "picRuler"
        Me.picRuler.Size = New System.Drawing.Size(761, 27)
        Me.picRuler.TabIndex = 9
        Me.picRuler.TabStop = False
        '
        'RTFData
        '
        Me.RTFData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RTFData.DetectUrls = False
        Me.RTFData.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RTFData.HideSelection = False
        Me.RTFData.Line = 0
        Me.RTFData.LineEnabled = False
        Me.RTFData.Location = New System.Drawing.Point(0, 30)
        Me.RTFData.Name = "RTFData"
        Me.RTFData.Size = New System.Drawing.Size(761, 176)
        Me.RTFData.TabIndex = 6
        Me.RTFData.Text = ""
        Me.RTFData.VPosition = 0
        Me.RTFData.VScrollPosition = 0
        Me.RTFData.WordWrap = False
        '
        'Panel1
        '
        Me.Panel1.AutoScroll = True
        Me.Panel1.Controls.Add(Me.lblPreview)
        Me.Panel1.Controls.Add(Me.btnCloseEditFormat)
        Me.Panel1.Controls.Add(Me.pgbPreview)
        Me.Panel1.Controls.Add(Me.picPreview)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(764, 402)
        Me.Panel1.TabIndex = 7
        '
        'lblPreview
        '
        Me.lblPreview.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPreview.Font = New System.Drawing.Font("Arial Unicode MS", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPreview.Location = New System.Drawing.Point(6, 8)
        Me.lblPreview.Name = "lblPreview"
        Me.lblPreview.Size = New System.Drawing.Size(755, 60)
        Me.lblPreview.TabIndex = 8
        Me.lblPreview.Text = DTXT_PRN_PPREVIEW
        Me.lblPreview.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnCloseEditFormat
        '
        Me.btnCloseEditFormat.Image = My.Resources.Resources.cancel_16x16
        Me.btnCloseEditFormat.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCloseEditFormat.Location = New System.Drawing.Point(285, 197)
        Me.btnCloseEditFormat.Name = "btnCloseEditFormat"
        Me.btnCloseEditFormat.Size = New System.Drawing.Size(90, 30)
        Me.btnCloseEditFormat.TabIndex = 9
        Me.btnCloseEditFormat.Text = DTXT_EXIT_NO_SHORTCUT
        Me.btnCloseEditFormat.UseVisualStyleBackColor = True
        Me.btnCloseEditFormat.Visible = False
        '
        'pgbPreview
        '
        Me.pgbPreview.Location = New System.Drawing.Point(329, 269)
        Me.pgbPreview.Name = "pgbPreview"
        Me.pgbPreview.Size = New System.Drawing.Size(75, 15)
        Me.pgbPreview.Step = 1
        Me.pgbPreview.TabIndex = 8
        Me.pgbPreview.Visible = False
        '
        'picPreview
        '
        Me.picPreview.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.picPreview.BackColor = System.Drawing.Color.Transparent
        Me.picPreview.Location = New System.Drawing.Point(50, 71)
        Me.picPreview.Name = "picPreview"
        Me.picPreview.Size = New System.Drawing.Size(100, 100)
        Me.picPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picPreview.TabIndex = 7
        Me.picPreview.TabStop = False
        '
        'LVData
        '
        Me.LVData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LVData.Font = New System.Drawing.Font("Arial Unicode MS", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LVData.FullRowSelect = True
        Me.LVData.HideSelection = False
        Me.LVData.LargeImageList = Me.ImgBig
        Me.LVData.Location = New System.Drawing.Point(0, 0)
        Me.LVData.Name = "LVData"
        Me.LVData.Size = New System.Drawing.Size(766, 616)
        Me.LVData.SmallImageList = Me.ImgList
        Me.LVData.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.LVData.TabIndex = 2
        Me.LVData.UseCompatibleStateImageBehavior = False
        Me.LVData.View = System.Windows.Forms.View.Details
        '
        'UData
        '
        Me.Controls.Add(Me.scMain)
        Me.Name = "UData"
        Me.Size = New System.Drawing.Size(1155, 616)
        Me.scMain.Panel1.ResumeLayout(False)
        Me.scMain.Panel2.ResumeLayout(False)
        CType(Me.scMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scMain.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.tabPrint.ResumeLayout(False)
        Me.tabFormat.ResumeLayout(False)
        Me.tabFormat.PerformLayout
        Me.tabVariable.ResumeLayout(False)
        Me.tabVariable.PerformLayout
        Me.tabParameter.ResumeLayout(False)
        Me.tabParameter.PerformLayout
        Me.tabDisplayFormat.ResumeLayout(False)
        Me.tabDisplayFormat.PerformLayout
        Me.tabAscii.ResumeLayout(False)
        Me.tabPrinter.ResumeLayout(False)
        Me.tabPrinter.PerformLayout
        Me.grpPrinterFeatures.ResumeLayout(False)
        Me.grpPrinterFeatures.PerformLayout
        Me.tabBasic.ResumeLayout(False)
        Me.tabBasic.PerformLayout
        Me.tabTokens.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.scPrint.Panel1.ResumeLayout(False)
        Me.scPrint.Panel2.ResumeLayout(False)
        CType(Me.scPrint, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scPrint.ResumeLayout(False)
        CType(Me.picRuler, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout
        CType(Me.picPreview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

End Sub
End Class
