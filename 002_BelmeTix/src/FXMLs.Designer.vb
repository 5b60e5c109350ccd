<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FXMLs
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FXMLs))
        Me.txtXMLsLocation = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.dlgFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.lstXMLs = New System.Windows.Forms.ListView()
        Me.colXMLs = New System.Windows.Forms.ColumnHeader()
        Me.colXmlver = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colVersion = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colWhynot = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colEncoding = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imlstIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.lstSections = New System.Windows.Forms.ListView()
        Me.colSections = New System.Windows.Forms.ColumnHeader()
        Me.lstElements = New System.Windows.Forms.ListView()
        Me.colElement = New System.Windows.Forms.ColumnHeader()
        Me.colValue = New System.Windows.Forms.ColumnHeader()
        Me.btnEdit = New System.Windows.Forms.Button()
        Me.btnChangeElement = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnAddElement = New System.Windows.Forms.Button()
        Me.btnRemoveElement = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboElements = New System.Windows.Forms.ComboBox()
        Me.picXmlOk = New System.Windows.Forms.PictureBox()
        Me.btnCheck = New System.Windows.Forms.Button()
        Me.lblWhynot = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboSections = New System.Windows.Forms.ComboBox()
        Me.bntAddSecion = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.radAfter = New System.Windows.Forms.RadioButton()
        Me.radBefore = New System.Windows.Forms.RadioButton()
        Me.chkBackup = New System.Windows.Forms.CheckBox()
        Me.btnHide = New System.Windows.Forms.Button()
        Me.btnChangeName = New System.Windows.Forms.Button()
        Me.cboHwID = New System.Windows.Forms.ComboBox()
        Me.txtLegal = New System.Windows.Forms.TextBox()
        Me.txtRelease = New System.Windows.Forms.TextBox()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.txtLamguage = New System.Windows.Forms.TextBox()
        Me.txtRelfMot = New System.Windows.Forms.TextBox()
        Me.txtSwLevel = New System.Windows.Forms.TextBox()
        Me.txtLoader = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.btnChangeVersion = New System.Windows.Forms.Button()
        Me.cboEncoding = New System.Windows.Forms.ComboBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.btnGetInfo = New System.Windows.Forms.Button()
        Me.btnChangeXmlVersion = New System.Windows.Forms.Button()
        CType(Me.picXmlOk, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(8, 441)
        Me.grpSeparator.Size = New System.Drawing.Size(971, 8)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(819, 457)
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(899, 457)
        '
        'txtXMLsLocation
        '
        Me.txtXMLsLocation.Enabled = False
        Me.txtXMLsLocation.Location = New System.Drawing.Point(107, 13)
        Me.txtXMLsLocation.Name = "txtXMLsLocation"
        Me.txtXMLsLocation.Size = New System.Drawing.Size(375, 20)
        Me.txtXMLsLocation.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(76, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "XMLs' location"
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(498, 8)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(59, 29)
        Me.btnBrowse.TabIndex = 5
        Me.btnBrowse.Text = "..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'lstXMLs
        '
        Me.lstXMLs.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colXMLs, Me.colXmlver, Me.colVersion, Me.colWhynot, Me.colEncoding})
        Me.lstXMLs.FullRowSelect = True
        Me.lstXMLs.HideSelection = False
        Me.lstXMLs.Location = New System.Drawing.Point(8, 58)
        Me.lstXMLs.MultiSelect = False
        Me.lstXMLs.Name = "lstXMLs"
        Me.lstXMLs.Size = New System.Drawing.Size(404, 231)
        Me.lstXMLs.SmallImageList = Me.imlstIcons
        Me.lstXMLs.TabIndex = 6
        Me.lstXMLs.UseCompatibleStateImageBehavior = False
        Me.lstXMLs.View = System.Windows.Forms.View.Details
        '
        'colXMLs
        '
        Me.colXMLs.Text = "XMLs Files"
        Me.colXMLs.Width = 129
        '
        'colXmlver
        '
        Me.colXmlver.Text = "XML ver"
        '
        'colVersion
        '
        Me.colVersion.Text = "Version"
        Me.colVersion.Width = 160
        '
        'colWhynot
        '
        Me.colWhynot.Text = "Why not accepted"
        Me.colWhynot.Width = 159
        '
        'colEncoding
        '
        Me.colEncoding.Text = "Encoding"
        '
        'imlstIcons
        '
        Me.imlstIcons.ImageStream = CType(resources.GetObject("imlstIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlstIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imlstIcons.Images.SetKeyName(0, "green_ball.ico")
        Me.imlstIcons.Images.SetKeyName(1, "red_ball.ico")
        Me.imlstIcons.Images.SetKeyName(2, "yellow_ball.ico")
        Me.imlstIcons.Images.SetKeyName(3, "critical.ICO")
        '
        'lstSections
        '
        Me.lstSections.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colSections})
        Me.lstSections.FullRowSelect = True
        Me.lstSections.HideSelection = False
        Me.lstSections.Location = New System.Drawing.Point(418, 58)
        Me.lstSections.Name = "lstSections"
        Me.lstSections.Size = New System.Drawing.Size(162, 231)
        Me.lstSections.TabIndex = 7
        Me.lstSections.UseCompatibleStateImageBehavior = False
        Me.lstSections.View = System.Windows.Forms.View.Details
        '
        'colSections
        '
        Me.colSections.Text = "Sections"
        Me.colSections.Width = 121
        '
        'lstElements
        '
        Me.lstElements.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colElement, Me.colValue})
        Me.lstElements.FullRowSelect = True
        Me.lstElements.HideSelection = False
        Me.lstElements.Location = New System.Drawing.Point(586, 58)
        Me.lstElements.Name = "lstElements"
        Me.lstElements.Size = New System.Drawing.Size(385, 231)
        Me.lstElements.TabIndex = 8
        Me.lstElements.UseCompatibleStateImageBehavior = False
        Me.lstElements.View = System.Windows.Forms.View.Details
        '
        'colElement
        '
        Me.colElement.Text = "Element"
        Me.colElement.Width = 100
        '
        'colValue
        '
        Me.colValue.Text = "Value"
        Me.colValue.Width = 210
        '
        'btnEdit
        '
        Me.btnEdit.Location = New System.Drawing.Point(8, 295)
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.Size = New System.Drawing.Size(83, 25)
        Me.btnEdit.TabIndex = 9
        Me.btnEdit.Text = "Edit"
        Me.btnEdit.UseVisualStyleBackColor = True
        '
        'btnChangeElement
        '
        Me.btnChangeElement.Location = New System.Drawing.Point(586, 298)
        Me.btnChangeElement.Name = "btnChangeElement"
        Me.btnChangeElement.Size = New System.Drawing.Size(83, 25)
        Me.btnChangeElement.TabIndex = 10
        Me.btnChangeElement.Text = "Change"
        Me.btnChangeElement.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(8, 352)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(83, 25)
        Me.btnSave.TabIndex = 11
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnAddElement
        '
        Me.btnAddElement.Location = New System.Drawing.Point(675, 298)
        Me.btnAddElement.Name = "btnAddElement"
        Me.btnAddElement.Size = New System.Drawing.Size(83, 25)
        Me.btnAddElement.TabIndex = 13
        Me.btnAddElement.Text = "Add"
        Me.btnAddElement.UseVisualStyleBackColor = True
        '
        'btnRemoveElement
        '
        Me.btnRemoveElement.Location = New System.Drawing.Point(764, 298)
        Me.btnRemoveElement.Name = "btnRemoveElement"
        Me.btnRemoveElement.Size = New System.Drawing.Size(83, 25)
        Me.btnRemoveElement.TabIndex = 14
        Me.btnRemoveElement.Text = "Remove"
        Me.btnRemoveElement.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(599, 358)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(85, 13)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Known elements"
        '
        'cboElements
        '
        Me.cboElements.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboElements.FormattingEnabled = True
        Me.cboElements.Location = New System.Drawing.Point(690, 357)
        Me.cboElements.Name = "cboElements"
        Me.cboElements.Size = New System.Drawing.Size(172, 21)
        Me.cboElements.TabIndex = 16
        '
        'picXmlOk
        '
        Me.picXmlOk.Location = New System.Drawing.Point(8, 392)
        Me.picXmlOk.Name = "picXmlOk"
        Me.picXmlOk.Size = New System.Drawing.Size(33, 21)
        Me.picXmlOk.TabIndex = 17
        Me.picXmlOk.TabStop = False
        '
        'btnCheck
        '
        Me.btnCheck.Location = New System.Drawing.Point(54, 389)
        Me.btnCheck.Name = "btnCheck"
        Me.btnCheck.Size = New System.Drawing.Size(83, 25)
        Me.btnCheck.TabIndex = 18
        Me.btnCheck.Text = "Check"
        Me.btnCheck.UseVisualStyleBackColor = True
        '
        'lblWhynot
        '
        Me.lblWhynot.AutoSize = True
        Me.lblWhynot.Location = New System.Drawing.Point(5, 424)
        Me.lblWhynot.Name = "lblWhynot"
        Me.lblWhynot.Size = New System.Drawing.Size(10, 13)
        Me.lblWhynot.TabIndex = 19
        Me.lblWhynot.Text = "-"
        Me.lblWhynot.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(417, 360)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(82, 13)
        Me.Label3.TabIndex = 20
        Me.Label3.Text = "Known sections"
        '
        'cboSections
        '
        Me.cboSections.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSections.FormattingEnabled = True
        Me.cboSections.Location = New System.Drawing.Point(510, 357)
        Me.cboSections.Name = "cboSections"
        Me.cboSections.Size = New System.Drawing.Size(70, 21)
        Me.cboSections.TabIndex = 21
        '
        'bntAddSecion
        '
        Me.bntAddSecion.Location = New System.Drawing.Point(418, 295)
        Me.bntAddSecion.Name = "bntAddSecion"
        Me.bntAddSecion.Size = New System.Drawing.Size(83, 25)
        Me.bntAddSecion.TabIndex = 22
        Me.bntAddSecion.Text = "Add"
        Me.bntAddSecion.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.radAfter)
        Me.GroupBox1.Controls.Add(Me.radBefore)
        Me.GroupBox1.Location = New System.Drawing.Point(509, 289)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(71, 54)
        Me.GroupBox1.TabIndex = 23
        Me.GroupBox1.TabStop = False
        '
        'radAfter
        '
        Me.radAfter.AutoSize = True
        Me.radAfter.Location = New System.Drawing.Point(6, 31)
        Me.radAfter.Name = "radAfter"
        Me.radAfter.Size = New System.Drawing.Size(47, 17)
        Me.radAfter.TabIndex = 1
        Me.radAfter.Text = "After"
        Me.radAfter.UseVisualStyleBackColor = True
        '
        'radBefore
        '
        Me.radBefore.AutoSize = True
        Me.radBefore.Checked = True
        Me.radBefore.Location = New System.Drawing.Point(6, 9)
        Me.radBefore.Name = "radBefore"
        Me.radBefore.Size = New System.Drawing.Size(56, 17)
        Me.radBefore.TabIndex = 0
        Me.radBefore.TabStop = True
        Me.radBefore.Text = "Before"
        Me.radBefore.UseVisualStyleBackColor = True
        '
        'chkBackup
        '
        Me.chkBackup.AutoSize = True
        Me.chkBackup.Checked = True
        Me.chkBackup.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBackup.Location = New System.Drawing.Point(97, 357)
        Me.chkBackup.Name = "chkBackup"
        Me.chkBackup.Size = New System.Drawing.Size(116, 17)
        Me.chkBackup.TabIndex = 24
        Me.chkBackup.Text = "Save backup copy"
        Me.chkBackup.UseVisualStyleBackColor = True
        '
        'btnHide
        '
        Me.btnHide.Location = New System.Drawing.Point(329, 295)
        Me.btnHide.Name = "btnHide"
        Me.btnHide.Size = New System.Drawing.Size(83, 25)
        Me.btnHide.TabIndex = 25
        Me.btnHide.Text = "Hide"
        Me.btnHide.UseVisualStyleBackColor = True
        '
        'btnChangeName
        '
        Me.btnChangeName.Location = New System.Drawing.Point(240, 295)
        Me.btnChangeName.Name = "btnChangeName"
        Me.btnChangeName.Size = New System.Drawing.Size(83, 25)
        Me.btnChangeName.TabIndex = 26
        Me.btnChangeName.Text = "Change name"
        Me.btnChangeName.UseVisualStyleBackColor = True
        '
        'cboHwID
        '
        Me.cboHwID.FormattingEnabled = True
        Me.cboHwID.Location = New System.Drawing.Point(586, 417)
        Me.cboHwID.Name = "cboHwID"
        Me.cboHwID.Size = New System.Drawing.Size(75, 21)
        Me.cboHwID.TabIndex = 27
        '
        'txtLegal
        '
        Me.txtLegal.Location = New System.Drawing.Point(667, 417)
        Me.txtLegal.MaxLength = 2
        Me.txtLegal.Name = "txtLegal"
        Me.txtLegal.Size = New System.Drawing.Size(36, 20)
        Me.txtLegal.TabIndex = 28
        Me.txtLegal.Text = "01"
        '
        'txtRelease
        '
        Me.txtRelease.Location = New System.Drawing.Point(709, 417)
        Me.txtRelease.MaxLength = 6
        Me.txtRelease.Name = "txtRelease"
        Me.txtRelease.Size = New System.Drawing.Size(49, 20)
        Me.txtRelease.TabIndex = 29
        Me.txtRelease.Text = "000000"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(764, 417)
        Me.txtName.MaxLength = 8
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(69, 20)
        Me.txtName.TabIndex = 30
        Me.txtName.Text = "NNNNNNNN"
        '
        'txtLamguage
        '
        Me.txtLamguage.Location = New System.Drawing.Point(839, 417)
        Me.txtLamguage.MaxLength = 2
        Me.txtLamguage.Name = "txtLamguage"
        Me.txtLamguage.Size = New System.Drawing.Size(23, 20)
        Me.txtLamguage.TabIndex = 31
        Me.txtLamguage.Text = "XX"
        '
        'txtRelfMot
        '
        Me.txtRelfMot.Location = New System.Drawing.Point(868, 417)
        Me.txtRelfMot.MaxLength = 4
        Me.txtRelfMot.Name = "txtRelfMot"
        Me.txtRelfMot.Size = New System.Drawing.Size(42, 20)
        Me.txtRelfMot.TabIndex = 32
        Me.txtRelfMot.Text = "0001"
        '
        'txtSwLevel
        '
        Me.txtSwLevel.Location = New System.Drawing.Point(916, 417)
        Me.txtSwLevel.MaxLength = 3
        Me.txtSwLevel.Name = "txtSwLevel"
        Me.txtSwLevel.Size = New System.Drawing.Size(31, 20)
        Me.txtSwLevel.TabIndex = 33
        Me.txtSwLevel.Text = "105"
        '
        'txtLoader
        '
        Me.txtLoader.Location = New System.Drawing.Point(953, 417)
        Me.txtLoader.MaxLength = 1
        Me.txtLoader.Name = "txtLoader"
        Me.txtLoader.Size = New System.Drawing.Size(18, 20)
        Me.txtLoader.TabIndex = 34
        Me.txtLoader.Text = "6"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(544, 424)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(34, 13)
        Me.Label4.TabIndex = 35
        Me.Label4.Text = "RELF"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(607, 399)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(40, 13)
        Me.Label5.TabIndex = 36
        Me.Label5.Text = "HW ID"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(664, 399)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(33, 13)
        Me.Label6.TabIndex = 37
        Me.Label6.Text = "Legal"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(706, 400)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(46, 13)
        Me.Label7.TabIndex = 38
        Me.Label7.Text = "Release"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(761, 399)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(53, 13)
        Me.Label8.TabIndex = 39
        Me.Label8.Text = "Sw Name"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(836, 400)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(31, 13)
        Me.Label9.TabIndex = 40
        Me.Label9.Text = "Lang"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(870, 400)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(25, 13)
        Me.Label10.TabIndex = 41
        Me.Label10.Text = "Mot"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(901, 400)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(33, 13)
        Me.Label11.TabIndex = 42
        Me.Label11.Text = "Level"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(938, 399)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(40, 13)
        Me.Label12.TabIndex = 43
        Me.Label12.Text = "Loader"
        '
        'btnChangeVersion
        '
        Me.btnChangeVersion.Location = New System.Drawing.Point(97, 295)
        Me.btnChangeVersion.Name = "btnChangeVersion"
        Me.btnChangeVersion.Size = New System.Drawing.Size(116, 25)
        Me.btnChangeVersion.TabIndex = 44
        Me.btnChangeVersion.Text = "Change version"
        Me.btnChangeVersion.UseVisualStyleBackColor = True
        '
        'cboEncoding
        '
        Me.cboEncoding.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEncoding.FormattingEnabled = True
        Me.cboEncoding.Location = New System.Drawing.Point(307, 357)
        Me.cboEncoding.Name = "cboEncoding"
        Me.cboEncoding.Size = New System.Drawing.Size(105, 21)
        Me.cboEncoding.TabIndex = 46
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(249, 360)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(52, 13)
        Me.Label13.TabIndex = 45
        Me.Label13.Text = "Encoding"
        '
        'btnGetInfo
        '
        Me.btnGetInfo.Location = New System.Drawing.Point(236, 388)
        Me.btnGetInfo.Name = "btnGetInfo"
        Me.btnGetInfo.Size = New System.Drawing.Size(176, 25)
        Me.btnGetInfo.TabIndex = 47
        Me.btnGetInfo.Text = "Get info from connected scale"
        Me.btnGetInfo.UseVisualStyleBackColor = True
        '
        'btnChangeXmlVersion
        '
        Me.btnChangeXmlVersion.Location = New System.Drawing.Point(97, 322)
        Me.btnChangeXmlVersion.Name = "btnChangeXmlVersion"
        Me.btnChangeXmlVersion.Size = New System.Drawing.Size(116, 25)
        Me.btnChangeXmlVersion.TabIndex = 48
        Me.btnChangeXmlVersion.Text = "Change xml version"
        Me.btnChangeXmlVersion.UseVisualStyleBackColor = True
        '
        'FXMLs
        '
        Me.ClientSize = New System.Drawing.Size(983, 486)
        Me.Controls.Add(Me.btnChangeXmlVersion)
        Me.Controls.Add(Me.btnChangeVersion)
        Me.Controls.Add(Me.cboEncoding)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtLoader)
        Me.Controls.Add(Me.btnGetInfo)
        Me.Controls.Add(Me.txtSwLevel)
        Me.Controls.Add(Me.txtRelfMot)
        Me.Controls.Add(Me.txtLamguage)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtRelease)
        Me.Controls.Add(Me.txtLegal)
        Me.Controls.Add(Me.cboHwID)
        Me.Controls.Add(Me.btnHide)
        Me.Controls.Add(Me.bntAddSecion)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cboSections)
        Me.Controls.Add(Me.btnCheck)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnChangeName)
        Me.Controls.Add(Me.chkBackup)
        Me.Controls.Add(Me.btnEdit)
        Me.Controls.Add(Me.lstElements)
        Me.Controls.Add(Me.lblWhynot)
        Me.Controls.Add(Me.btnRemoveElement)
        Me.Controls.Add(Me.picXmlOk)
        Me.Controls.Add(Me.btnAddElement)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cboElements)
        Me.Controls.Add(Me.btnChangeElement)
        Me.Controls.Add(Me.txtXMLsLocation)
        Me.Controls.Add(Me.lstXMLs)
        Me.Controls.Add(Me.lstSections)
        Me.Controls.Add(Me.btnBrowse)
        Me.Name = "FXMLs"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "XMLs management"
        Me.Controls.SetChildIndex(Me.btnBrowse, 0)
        Me.Controls.SetChildIndex(Me.lstSections, 0)
        Me.Controls.SetChildIndex(Me.lstXMLs, 0)
        Me.Controls.SetChildIndex(Me.txtXMLsLocation, 0)
        Me.Controls.SetChildIndex(Me.btnChangeElement, 0)
        Me.Controls.SetChildIndex(Me.cboElements, 0)
        Me.Controls.SetChildIndex(Me.Label1, 0)
        Me.Controls.SetChildIndex(Me.Label2, 0)
        Me.Controls.SetChildIndex(Me.btnSave, 0)
        Me.Controls.SetChildIndex(Me.btnAddElement, 0)
        Me.Controls.SetChildIndex(Me.picXmlOk, 0)
        Me.Controls.SetChildIndex(Me.btnRemoveElement, 0)
        Me.Controls.SetChildIndex(Me.lblWhynot, 0)
        Me.Controls.SetChildIndex(Me.lstElements, 0)
        Me.Controls.SetChildIndex(Me.btnEdit, 0)
        Me.Controls.SetChildIndex(Me.chkBackup, 0)
        Me.Controls.SetChildIndex(Me.btnChangeName, 0)
        Me.Controls.SetChildIndex(Me.Label3, 0)
        Me.Controls.SetChildIndex(Me.btnCheck, 0)
        Me.Controls.SetChildIndex(Me.cboSections, 0)
        Me.Controls.SetChildIndex(Me.GroupBox1, 0)
        Me.Controls.SetChildIndex(Me.bntAddSecion, 0)
        Me.Controls.SetChildIndex(Me.btnHide, 0)
        Me.Controls.SetChildIndex(Me.cboHwID, 0)
        Me.Controls.SetChildIndex(Me.txtLegal, 0)
        Me.Controls.SetChildIndex(Me.txtRelease, 0)
        Me.Controls.SetChildIndex(Me.Label5, 0)
        Me.Controls.SetChildIndex(Me.txtName, 0)
        Me.Controls.SetChildIndex(Me.txtLamguage, 0)
        Me.Controls.SetChildIndex(Me.txtRelfMot, 0)
        Me.Controls.SetChildIndex(Me.txtSwLevel, 0)
        Me.Controls.SetChildIndex(Me.btnGetInfo, 0)
        Me.Controls.SetChildIndex(Me.txtLoader, 0)
        Me.Controls.SetChildIndex(Me.Label4, 0)
        Me.Controls.SetChildIndex(Me.Label6, 0)
        Me.Controls.SetChildIndex(Me.Label7, 0)
        Me.Controls.SetChildIndex(Me.Label8, 0)
        Me.Controls.SetChildIndex(Me.Label11, 0)
        Me.Controls.SetChildIndex(Me.Label9, 0)
        Me.Controls.SetChildIndex(Me.Label12, 0)
        Me.Controls.SetChildIndex(Me.Label10, 0)
        Me.Controls.SetChildIndex(Me.Label13, 0)
        Me.Controls.SetChildIndex(Me.cboEncoding, 0)
        Me.Controls.SetChildIndex(Me.btnChangeVersion, 0)
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.Controls.SetChildIndex(Me.btnChangeXmlVersion, 0)
        CType(Me.picXmlOk, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtXMLsLocation As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents lstXMLs As System.Windows.Forms.ListView
    Friend WithEvents colXMLs As System.Windows.Forms.ColumnHeader
    Friend WithEvents imlstIcons As System.Windows.Forms.ImageList
    Friend WithEvents lstSections As System.Windows.Forms.ListView
    Friend WithEvents colSections As System.Windows.Forms.ColumnHeader
    Friend WithEvents lstElements As System.Windows.Forms.ListView
    Friend WithEvents colElement As System.Windows.Forms.ColumnHeader
    Friend WithEvents colValue As System.Windows.Forms.ColumnHeader
    Friend WithEvents colVersion As System.Windows.Forms.ColumnHeader
    Friend WithEvents colWhynot As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnEdit As System.Windows.Forms.Button
    Friend WithEvents btnChangeElement As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnAddElement As System.Windows.Forms.Button
    Friend WithEvents btnRemoveElement As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cboElements As System.Windows.Forms.ComboBox
    Friend WithEvents colEncoding As System.Windows.Forms.ColumnHeader
    Friend WithEvents picXmlOk As System.Windows.Forms.PictureBox
    Friend WithEvents btnCheck As System.Windows.Forms.Button
    Friend WithEvents lblWhynot As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cboSections As System.Windows.Forms.ComboBox
    Friend WithEvents bntAddSecion As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents radAfter As System.Windows.Forms.RadioButton
    Friend WithEvents radBefore As System.Windows.Forms.RadioButton
    Friend WithEvents chkBackup As System.Windows.Forms.CheckBox
    Friend WithEvents btnHide As System.Windows.Forms.Button
    Friend WithEvents btnChangeName As System.Windows.Forms.Button
    Friend WithEvents cboHwID As System.Windows.Forms.ComboBox
    Friend WithEvents txtLegal As System.Windows.Forms.TextBox
    Friend WithEvents txtRelease As System.Windows.Forms.TextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents txtLamguage As System.Windows.Forms.TextBox
    Friend WithEvents txtRelfMot As System.Windows.Forms.TextBox
    Friend WithEvents txtSwLevel As System.Windows.Forms.TextBox
    Friend WithEvents txtLoader As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents btnChangeVersion As System.Windows.Forms.Button
    Friend WithEvents colXmlver As System.Windows.Forms.ColumnHeader
    Friend WithEvents cboEncoding As System.Windows.Forms.ComboBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents btnGetInfo As System.Windows.Forms.Button
    Friend WithEvents btnChangeXmlVersion As System.Windows.Forms.Button
End Class
