Partial Class FSetup

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblLegendOutRange As System.Windows.Forms.Label
    Friend WithEvents lblOutRange As System.Windows.Forms.Label
    Friend WithEvents lblUnion As System.Windows.Forms.Label
    Friend WithEvents lblLegendUnion As System.Windows.Forms.Label
    Friend WithEvents lblNotFound As System.Windows.Forms.Label
    Friend WithEvents lblLegendNotFound As System.Windows.Forms.Label
    Friend WithEvents USetupEditor1 As USetupEditor
    Friend WithEvents btnExportValues As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents lblNotValueFound As System.Windows.Forms.Label
    Friend WithEvents lblLegendNotValueFound As System.Windows.Forms.Label
    Friend WithEvents lblChangedMinMax As System.Windows.Forms.Label
    Friend WithEvents lblLegendChangedMinMax As System.Windows.Forms.Label
    Friend WithEvents btnSaveExit As System.Windows.Forms.Button
    Friend WithEvents chkSelect As System.Windows.Forms.CheckBox
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents btnClearSearch As System.Windows.Forms.Button
    Friend WithEvents lblFounfText As System.Windows.Forms.Label
    Friend WithEvents lblLegendFoundText As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents cmdGet As System.Windows.Forms.Button
    Friend WithEvents cmdSend As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents txtValue As System.Windows.Forms.TextBox
    Friend WithEvents txtNotes As System.Windows.Forms.TextBox
    Friend WithEvents tbpIntestazioni As System.Windows.Forms.TabPage
    Friend WithEvents tbpElements As System.Windows.Forms.TabPage
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents clmName As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmDesc As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmType As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmLocation As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmMask As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmValue As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmDimension As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmCategory As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdExport As System.Windows.Forms.Button
    Friend WithEvents cmdImport As System.Windows.Forms.Button
    Friend WithEvents CDS As System.Windows.Forms.SaveFileDialog
    Friend WithEvents CD As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents btnTool As System.Windows.Forms.Button
    Friend WithEvents pnlWait As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FSetup))
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.cmdGet = New System.Windows.Forms.Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.cmdSend = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.txtNotes = New System.Windows.Forms.TextBox()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.txtValue = New System.Windows.Forms.TextBox()
        Me.tbpIntestazioni = New System.Windows.Forms.TabPage()
        Me.USetupEditor1 = New BelmeTix.USetupEditor()
        Me.tbpElements = New System.Windows.Forms.TabPage()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.clmName = New System.Windows.Forms.ColumnHeader()
        Me.clmDesc = New System.Windows.Forms.ColumnHeader()
        Me.clmCategory = New System.Windows.Forms.ColumnHeader()
        Me.clmType = New System.Windows.Forms.ColumnHeader()
        Me.clmLocation = New System.Windows.Forms.ColumnHeader()
        Me.clmDimension = New System.Windows.Forms.ColumnHeader()
        Me.clmMask = New System.Windows.Forms.ColumnHeader()
        Me.clmValue = New System.Windows.Forms.ColumnHeader()
        Me.cmdExport = New System.Windows.Forms.Button()
        Me.CDS = New System.Windows.Forms.SaveFileDialog()
        Me.cmdImport = New System.Windows.Forms.Button()
        Me.CD = New System.Windows.Forms.OpenFileDialog()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.btnTool = New System.Windows.Forms.Button()
        Me.pnlWait = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblLegendOutRange = New System.Windows.Forms.Label()
        Me.lblOutRange = New System.Windows.Forms.Label()
        Me.lblUnion = New System.Windows.Forms.Label()
        Me.lblLegendUnion = New System.Windows.Forms.Label()
        Me.lblNotFound = New System.Windows.Forms.Label()
        Me.lblLegendNotFound = New System.Windows.Forms.Label()
        Me.btnExportValues = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.lblNotValueFound = New System.Windows.Forms.Label()
        Me.lblLegendNotValueFound = New System.Windows.Forms.Label()
        Me.lblChangedMinMax = New System.Windows.Forms.Label()
        Me.lblLegendChangedMinMax = New System.Windows.Forms.Label()
        Me.btnSaveExit = New System.Windows.Forms.Button()
        Me.chkSelect = New System.Windows.Forms.CheckBox()
        Me.btnSearch = New System.Windows.Forms.Button()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.btnClearSearch = New System.Windows.Forms.Button()
        Me.lblFounfText = New System.Windows.Forms.Label()
        Me.lblLegendFoundText = New System.Windows.Forms.Label()
        Me.TabControl1.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.tbpIntestazioni.SuspendLayout()
        Me.tbpElements.SuspendLayout()
        Me.pnlWait.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(0, 577)
        Me.grpSeparator.Size = New System.Drawing.Size(1140, 8)
        Me.grpSeparator.TabIndex = 99
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.Location = New System.Drawing.Point(690, 590)
        Me.cmdOk.TabIndex = 3
        Me.cmdOk.Text = DTXT_TABLE_SAVE
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(690, 616)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = DTXT_TABLE_EXIT
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(8, 8)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(143, 16)
        Me.lblName.TabIndex = 99
        Me.lblName.Text = DTXT_DB_NAME
        '
        'txtName
        '
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.Location = New System.Drawing.Point(8, 24)
        Me.txtName.MaxLength = 50
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(737, 20)
        Me.txtName.TabIndex = 1
        '
        'cmdGet
        '
        Me.cmdGet.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdGet.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cmdGet.Enabled = False
        Me.cmdGet.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdGet.ImageList = Me.ImageList1
        Me.cmdGet.Location = New System.Drawing.Point(8, 616)
        Me.cmdGet.Name = "cmdGet"
        Me.cmdGet.Size = New System.Drawing.Size(68, 23)
        Me.cmdGet.TabIndex = 6
        Me.cmdGet.Text = DTXT_TABLE_GET
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "")
        '
        'cmdSend
        '
        Me.cmdSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSend.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cmdSend.Enabled = False
        Me.cmdSend.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdSend.ImageList = Me.ImageList1
        Me.cmdSend.Location = New System.Drawing.Point(8, 590)
        Me.cmdSend.Name = "cmdSend"
        Me.cmdSend.Size = New System.Drawing.Size(68, 23)
        Me.cmdSend.TabIndex = 5
        Me.cmdSend.Text = DTXT_TABLE_SEND
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.tbpIntestazioni)
        Me.TabControl1.Controls.Add(Me.tbpElements)
        Me.TabControl1.DrawMode = System.Windows.Forms.TabDrawMode.OwnerDrawFixed
        Me.TabControl1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(8, 50)
        Me.TabControl1.Multiline = True
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(1124, 499)
        Me.TabControl1.TabIndex = 2
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.txtNotes)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(1116, 473)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = """"""
        Me.TabPage3.Text = "Note"
        '
        'txtNotes
        '
        Me.txtNotes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtNotes.Location = New System.Drawing.Point(0, 0)
        Me.txtNotes.MaxLength = 32000
        Me.txtNotes.Multiline = True
        Me.txtNotes.Name = "txtNotes"
        Me.txtNotes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtNotes.Size = New System.Drawing.Size(1116, 473)
        Me.txtNotes.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.txtValue)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(1116, 473)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = """"""
        Me.TabPage1.Text = DTXT_SUP_VALUE
        '
        'txtValue
        '
        Me.txtValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtValue.Location = New System.Drawing.Point(0, 0)
        Me.txtValue.MaxLength = 32000
        Me.txtValue.Multiline = True
        Me.txtValue.Name = "txtValue"
        Me.txtValue.ReadOnly = True
        Me.txtValue.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtValue.Size = New System.Drawing.Size(1116, 473)
        Me.txtValue.TabIndex = 3
        '
        'tbpIntestazioni
        '
        Me.tbpIntestazioni.Controls.Add(Me.USetupEditor1)
        Me.tbpIntestazioni.Location = New System.Drawing.Point(4, 22)
        Me.tbpIntestazioni.Name = "tbpIntestazioni"
        Me.tbpIntestazioni.Size = New System.Drawing.Size(1116, 473)
        Me.tbpIntestazioni.TabIndex = 1
        Me.tbpIntestazioni.Tag = """"""
        Me.tbpIntestazioni.Text = DTXT_SUP_HEADERS
        '
        'USetupEditor1
        '
        Me.USetupEditor1.Location = New System.Drawing.Point(0, 0)
        Me.USetupEditor1.Name = "USetupEditor1"
        Me.USetupEditor1.Size = New System.Drawing.Size(432, 288)
        Me.USetupEditor1.TabIndex = 0
        Me.USetupEditor1.Value = ""
        '
        'tbpElements
        '
        Me.tbpElements.Controls.Add(Me.ListView1)
        Me.tbpElements.Location = New System.Drawing.Point(4, 22)
        Me.tbpElements.Name = "tbpElements"
        Me.tbpElements.Size = New System.Drawing.Size(1116, 473)
        Me.tbpElements.TabIndex = 3
        Me.tbpElements.Tag = """"""
        Me.tbpElements.Text = DTXT_SUP_ELEMENT
        '
        'ListView1
        '
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.clmName, Me.clmDesc, Me.clmCategory, Me.clmType, Me.clmLocation, Me.clmDimension, Me.clmMask, Me.clmValue})
        Me.ListView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListView1.FullRowSelect = True
        Me.ListView1.Location = New System.Drawing.Point(0, 0)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(1116, 473)
        Me.ListView1.TabIndex = 2
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'clmName
        '
        Me.clmName.Text = DTXT_DB_NAME
        Me.clmName.Width = 0
        '
        'clmDesc
        '
        Me.clmDesc.Text = "Description"
        Me.clmDesc.Width = 120
        '
        'clmCategory
        '
        Me.clmCategory.Text = "Category"
        Me.clmCategory.Width = 100
        '
        'clmType
        '
        Me.clmType.Text = "Type"
        Me.clmType.Width = 50
        '
        'clmLocation
        '
        Me.clmLocation.Text = "Location"
        '
        'clmDimension
        '
        Me.clmDimension.Text = "Dimension"
        Me.clmDimension.Width = 65
        '
        'clmMask
        '
        Me.clmMask.Text = "Mask"
        Me.clmMask.Width = 50
        '
        'clmValue
        '
        Me.clmValue.Text = DTXT_SUP_VALUE
        Me.clmValue.Width = 65
        '
        'cmdExport
        '
        Me.cmdExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdExport.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cmdExport.Location = New System.Drawing.Point(111, 590)
        Me.cmdExport.Name = "cmdExport"
        Me.cmdExport.Size = New System.Drawing.Size(68, 23)
        Me.cmdExport.TabIndex = 100
        Me.cmdExport.Text = DTXT_SUP_EXPORT
        '
        'CDS
        '
        Me.CDS.CheckFileExists = True
        '
        'cmdImport
        '
        Me.cmdImport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdImport.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cmdImport.Location = New System.Drawing.Point(111, 616)
        Me.cmdImport.Name = "cmdImport"
        Me.cmdImport.Size = New System.Drawing.Size(68, 23)
        Me.cmdImport.TabIndex = 101
        Me.cmdImport.Text = DTXT_SUP_IMPORT
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(10, 555)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(1122, 16)
        Me.ProgressBar1.TabIndex = 102
        Me.ProgressBar1.Visible = False
        '
        'btnTool
        '
        Me.btnTool.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTool.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTool.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnTool.ImageList = Me.ImageList1
        Me.btnTool.Location = New System.Drawing.Point(214, 590)
        Me.btnTool.Name = "btnTool"
        Me.btnTool.Size = New System.Drawing.Size(142, 23)
        Me.btnTool.TabIndex = 103
        Me.btnTool.Text = DTXT_CALIB
        '
        'pnlWait
        '
        Me.pnlWait.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pnlWait.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlWait.Controls.Add(Me.Label1)
        Me.pnlWait.Location = New System.Drawing.Point(296, 24)
        Me.pnlWait.Name = "pnlWait"
        Me.pnlWait.Size = New System.Drawing.Size(272, 40)
        Me.pnlWait.TabIndex = 104
        Me.pnlWait.Visible = False
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Lime
        Me.Label1.Location = New System.Drawing.Point(71, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(143, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = DTXT_WAIT_LOAD
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLegendOutRange
        '
        Me.lblLegendOutRange.BackColor = System.Drawing.Color.Yellow
        Me.lblLegendOutRange.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblLegendOutRange.Location = New System.Drawing.Point(83, 5)
        Me.lblLegendOutRange.Name = "lblLegendOutRange"
        Me.lblLegendOutRange.Size = New System.Drawing.Size(19, 16)
        Me.lblLegendOutRange.TabIndex = 105
        Me.lblLegendOutRange.Text = " "
        '
        'lblOutRange
        '
        Me.lblOutRange.AutoSize = True
        Me.lblOutRange.Location = New System.Drawing.Point(108, 6)
        Me.lblOutRange.Name = "lblOutRange"
        Me.lblOutRange.Size = New System.Drawing.Size(95, 13)
        Me.lblOutRange.TabIndex = 106
        Me.lblOutRange.Text = DTXT_OUT_OF_RANGE_VALUE
        '
        'lblUnion
        '
        Me.lblUnion.AutoSize = True
        Me.lblUnion.Location = New System.Drawing.Point(288, 6)
        Me.lblUnion.Name = "lblUnion"
        Me.lblUnion.Size = New System.Drawing.Size(112, 13)
        Me.lblUnion.TabIndex = 108
        Me.lblUnion.Text = DTXT_SHARED_VALUE_MODIFIED
        '
        'lblLegendUnion
        '
        Me.lblLegendUnion.BackColor = System.Drawing.Color.Cyan
        Me.lblLegendUnion.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblLegendUnion.Location = New System.Drawing.Point(263, 5)
        Me.lblLegendUnion.Name = "lblLegendUnion"
        Me.lblLegendUnion.Size = New System.Drawing.Size(19, 16)
        Me.lblLegendUnion.TabIndex = 107
        Me.lblLegendUnion.Text = " "
        '
        'lblNotFound
        '
        Me.lblNotFound.AutoSize = True
        Me.lblNotFound.Location = New System.Drawing.Point(468, 7)
        Me.lblNotFound.Name = "lblNotFound"
        Me.lblNotFound.Size = New System.Drawing.Size(79, 13)
        Me.lblNotFound.TabIndex = 110
        Me.lblNotFound.Text = DTXT_NEW_ELEMENT
        '
        'lblLegendNotFound
        '
        Me.lblLegendNotFound.BackColor = System.Drawing.Color.Red
        Me.lblLegendNotFound.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblLegendNotFound.Location = New System.Drawing.Point(443, 6)
        Me.lblLegendNotFound.Name = "lblLegendNotFound"
        Me.lblLegendNotFound.Size = New System.Drawing.Size(19, 16)
        Me.lblLegendNotFound.TabIndex = 109
        Me.lblLegendNotFound.Text = " "
        '
        'btnExportValues
        '
        Me.btnExportValues.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnExportValues.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btnExportValues.Location = New System.Drawing.Point(471, 616)
        Me.btnExportValues.Name = "btnExportValues"
        Me.btnExportValues.Size = New System.Drawing.Size(169, 23)
        Me.btnExportValues.TabIndex = 111
        Me.btnExportValues.Text = "Export XML with default values"
        Me.btnExportValues.Visible = False
        '
        'cmdHelp
        '
        Me.cmdHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdHelp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdHelp.ForeColor = System.Drawing.SystemColors.Control
        Me.cmdHelp.Image = CType(resources.GetObject("cmdHelp.Image"), System.Drawing.Image)
        Me.cmdHelp.Location = New System.Drawing.Point(651, 616)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(24, 21)
        Me.cmdHelp.TabIndex = 112
        Me.cmdHelp.TabStop = False
        '
        'lblNotValueFound
        '
        Me.lblNotValueFound.AutoSize = True
        Me.lblNotValueFound.Location = New System.Drawing.Point(648, 7)
        Me.lblNotValueFound.Name = "lblNotValueFound"
        Me.lblNotValueFound.Size = New System.Drawing.Size(83, 13)
        Me.lblNotValueFound.TabIndex = 114
        Me.lblNotValueFound.Text = DTXT_NOT_FOUND_VALUE
        '
        'lblLegendNotValueFound
        '
        Me.lblLegendNotValueFound.BackColor = System.Drawing.Color.Orange
        Me.lblLegendNotValueFound.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblLegendNotValueFound.Location = New System.Drawing.Point(623, 6)
        Me.lblLegendNotValueFound.Name = "lblLegendNotValueFound"
        Me.lblLegendNotValueFound.Size = New System.Drawing.Size(19, 16)
        Me.lblLegendNotValueFound.TabIndex = 113
        Me.lblLegendNotValueFound.Text = " "
        '
        'lblChangedMinMax
        '
        Me.lblChangedMinMax.AutoSize = True
        Me.lblChangedMinMax.Location = New System.Drawing.Point(828, 7)
        Me.lblChangedMinMax.Name = "lblChangedMinMax"
        Me.lblChangedMinMax.Size = New System.Drawing.Size(124, 13)
        Me.lblChangedMinMax.TabIndex = 116
        Me.lblChangedMinMax.Text = DTXT_CHANGED_MINMAX
        '
        'lblLegendChangedMinMax
        '
        Me.lblLegendChangedMinMax.BackColor = System.Drawing.Color.Lime
        Me.lblLegendChangedMinMax.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblLegendChangedMinMax.Location = New System.Drawing.Point(803, 6)
        Me.lblLegendChangedMinMax.Name = "lblLegendChangedMinMax"
        Me.lblLegendChangedMinMax.Size = New System.Drawing.Size(19, 16)
        Me.lblLegendChangedMinMax.TabIndex = 115
        Me.lblLegendChangedMinMax.Text = " "
        '
        'btnSaveExit
        '
        Me.btnSaveExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSaveExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveExit.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnSaveExit.ImageList = Me.ImageList1
        Me.btnSaveExit.Location = New System.Drawing.Point(214, 616)
        Me.btnSaveExit.Name = "btnSaveExit"
        Me.btnSaveExit.Size = New System.Drawing.Size(142, 23)
        Me.btnSaveExit.TabIndex = 117
        Me.btnSaveExit.Text = DTXT_SAVEEXIT
        '
        'chkSelect
        '
        Me.chkSelect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkSelect.AutoSize = True
        Me.chkSelect.Location = New System.Drawing.Point(379, 619)
        Me.chkSelect.Name = "chkSelect"
        Me.chkSelect.Size = New System.Drawing.Size(83, 17)
        Me.chkSelect.TabIndex = 118
        Me.chkSelect.Text = "Select fields"
        Me.chkSelect.UseVisualStyleBackColor = True
        '
        'btnSearch
        '
        Me.btnSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSearch.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btnSearch.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnSearch.ImageList = Me.ImageList1
        Me.btnSearch.Location = New System.Drawing.Point(1064, 22)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(68, 23)
        Me.btnSearch.TabIndex = 119
        Me.btnSearch.Text = DTXT_SEARCH_REC
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.Location = New System.Drawing.Point(796, 24)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(218, 20)
        Me.txtSearch.TabIndex = 120
        '
        'btnClearSearch
        '
        Me.btnClearSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClearSearch.Location = New System.Drawing.Point(1029, 22)
        Me.btnClearSearch.Name = "btnClearSearch"
        Me.btnClearSearch.Size = New System.Drawing.Size(26, 23)
        Me.btnClearSearch.TabIndex = 121
        Me.btnClearSearch.Text = "X"
        Me.btnClearSearch.UseVisualStyleBackColor = True
        '
        'lblFounfText
        '
        Me.lblFounfText.AutoSize = True
        Me.lblFounfText.Location = New System.Drawing.Point(1005, 6)
        Me.lblFounfText.Name = "lblFounfText"
        Me.lblFounfText.Size = New System.Drawing.Size(57, 13)
        Me.lblFounfText.TabIndex = 123
        Me.lblFounfText.Text = DTXT_FOUND_TEXT
        '
        'lblLegendFoundText
        '
        Me.lblLegendFoundText.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.lblLegendFoundText.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblLegendFoundText.Location = New System.Drawing.Point(983, 6)
        Me.lblLegendFoundText.Name = "lblLegendFoundText"
        Me.lblLegendFoundText.Size = New System.Drawing.Size(19, 16)
        Me.lblLegendFoundText.TabIndex = 122
        Me.lblLegendFoundText.Text = " "
        '
        'FSetup
        '
        Me.AcceptButton = CType(Nothing, System.Windows.Forms.IButtonControl)
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = CType(Nothing, System.Windows.Forms.IButtonControl)
        Me.ClientSize = New System.Drawing.Size(1142, 642)
        Me.Controls.Add(Me.lblFounfText)
        Me.Controls.Add(Me.lblLegendFoundText)
        Me.Controls.Add(Me.btnClearSearch)
        Me.Controls.Add(Me.txtSearch)
        Me.Controls.Add(Me.btnSearch)
        Me.Controls.Add(Me.chkSelect)
        Me.Controls.Add(Me.btnSaveExit)
        Me.Controls.Add(Me.lblChangedMinMax)
        Me.Controls.Add(Me.lblLegendChangedMinMax)
        Me.Controls.Add(Me.lblNotValueFound)
        Me.Controls.Add(Me.lblLegendNotValueFound)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.btnExportValues)
        Me.Controls.Add(Me.lblNotFound)
        Me.Controls.Add(Me.lblLegendNotFound)
        Me.Controls.Add(Me.lblUnion)
        Me.Controls.Add(Me.lblLegendUnion)
        Me.Controls.Add(Me.btnTool)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.cmdImport)
        Me.Controls.Add(Me.lblOutRange)
        Me.Controls.Add(Me.pnlWait)
        Me.Controls.Add(Me.cmdExport)
        Me.Controls.Add(Me.cmdSend)
        Me.Controls.Add(Me.lblLegendOutRange)
        Me.Controls.Add(Me.cmdGet)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.HelpButton = False
        Me.Name = "FSetup"
        Me.ResourceFile = "belmetix.resources"
        Me.ResourceName = "IconSetup"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Setup's Management"
        Me.Controls.SetChildIndex(Me.TabControl1, 0)
        Me.Controls.SetChildIndex(Me.lblName, 0)
        Me.Controls.SetChildIndex(Me.txtName, 0)
        Me.Controls.SetChildIndex(Me.cmdGet, 0)
        Me.Controls.SetChildIndex(Me.lblLegendOutRange, 0)
        Me.Controls.SetChildIndex(Me.cmdSend, 0)
        Me.Controls.SetChildIndex(Me.cmdExport, 0)
        Me.Controls.SetChildIndex(Me.pnlWait, 0)
        Me.Controls.SetChildIndex(Me.lblOutRange, 0)
        Me.Controls.SetChildIndex(Me.cmdImport, 0)
        Me.Controls.SetChildIndex(Me.ProgressBar1, 0)
        Me.Controls.SetChildIndex(Me.btnTool, 0)
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.Controls.SetChildIndex(Me.lblLegendUnion, 0)
        Me.Controls.SetChildIndex(Me.lblUnion, 0)
        Me.Controls.SetChildIndex(Me.lblLegendNotFound, 0)
        Me.Controls.SetChildIndex(Me.lblNotFound, 0)
        Me.Controls.SetChildIndex(Me.btnExportValues, 0)
        Me.Controls.SetChildIndex(Me.cmdHelp, 0)
        Me.Controls.SetChildIndex(Me.lblLegendNotValueFound, 0)
        Me.Controls.SetChildIndex(Me.lblNotValueFound, 0)
        Me.Controls.SetChildIndex(Me.lblLegendChangedMinMax, 0)
        Me.Controls.SetChildIndex(Me.lblChangedMinMax, 0)
        Me.Controls.SetChildIndex(Me.btnSaveExit, 0)
        Me.Controls.SetChildIndex(Me.chkSelect, 0)
        Me.Controls.SetChildIndex(Me.btnSearch, 0)
        Me.Controls.SetChildIndex(Me.txtSearch, 0)
        Me.Controls.SetChildIndex(Me.btnClearSearch, 0)
        Me.Controls.SetChildIndex(Me.lblLegendFoundText, 0)
        Me.Controls.SetChildIndex(Me.lblFounfText, 0)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.tbpIntestazioni.ResumeLayout(False)
        Me.tbpElements.ResumeLayout(False)
        Me.pnlWait.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
