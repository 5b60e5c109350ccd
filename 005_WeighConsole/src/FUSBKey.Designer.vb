<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FUSBKey
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FUSBKey))
        Me.lblPath = New System.Windows.Forms.Label()
        Me.txtpath = New System.Windows.Forms.TextBox()
        Me.lsvFile = New System.Windows.Forms.ListView()
        Me.colName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colSize = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDateTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imlFileType = New System.Windows.Forms.ImageList(Me.components)
        Me.tmrManageUsb = New System.Windows.Forms.Timer(Me.components)
        Me.lblState = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.pgbProgress = New System.Windows.Forms.ProgressBar()
        Me.btnCopyTo = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnNewFolder = New System.Windows.Forms.Button()
        Me.btnCopyFrom = New System.Windows.Forms.Button()
        Me.btnSetTime = New System.Windows.Forms.Button()
        Me.btnBack = New System.Windows.Forms.Button()
        Me.btnExportWeighs = New System.Windows.Forms.Button()
        Me.mnuStorageDevice = New System.Windows.Forms.MenuStrip()
        Me.mnuitmStorageDevice = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuitmPrinterPort = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuitmAuxPort = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuitmUsbKey = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuitmSdCard = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuitmUsbKeyDirect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuitmSdCardDirect = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnTest = New System.Windows.Forms.Button()
        Me.mnuStorageDevice.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblPath
        '
        Me.lblPath.AutoSize = True
        Me.lblPath.Location = New System.Drawing.Point(12, 28)
        Me.lblPath.Name = "lblPath"
        Me.lblPath.Size = New System.Drawing.Size(29, 13)
        Me.lblPath.TabIndex = 0
        Me.lblPath.Text = "Path"
        '
        'txtpath
        '
        Me.txtpath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtpath.BackColor = System.Drawing.Color.WhiteSmoke
        Me.txtpath.Location = New System.Drawing.Point(63, 25)
        Me.txtpath.Name = "txtpath"
        Me.txtpath.ReadOnly = True
        Me.txtpath.Size = New System.Drawing.Size(588, 20)
        Me.txtpath.TabIndex = 1
        '
        'lsvFile
        '
        Me.lsvFile.AllowDrop = True
        Me.lsvFile.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lsvFile.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colSize, Me.colDateTime})
        Me.lsvFile.Location = New System.Drawing.Point(15, 94)
        Me.lsvFile.Name = "lsvFile"
        Me.lsvFile.Size = New System.Drawing.Size(636, 272)
        Me.lsvFile.SmallImageList = Me.imlFileType
        Me.lsvFile.TabIndex = 2
        Me.lsvFile.UseCompatibleStateImageBehavior = False
        Me.lsvFile.View = System.Windows.Forms.View.Details
        '
        'colName
        '
        Me.colName.Text = "Name"
        Me.colName.Width = 266
        '
        'colSize
        '
        Me.colSize.Text = "Size"
        Me.colSize.Width = 165
        '
        'colDateTime
        '
        Me.colDateTime.Text = "Date time"
        Me.colDateTime.Width = 121
        '
        'imlFileType
        '
        Me.imlFileType.ImageStream = CType(resources.GetObject("imlFileType.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlFileType.TransparentColor = System.Drawing.Color.Transparent
        Me.imlFileType.Images.SetKeyName(0, "folder.png")
        Me.imlFileType.Images.SetKeyName(1, "file.png")
        '
        'tmrManageUsb
        '
        Me.tmrManageUsb.Interval = 250
        '
        'lblState
        '
        Me.lblState.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblState.BackColor = System.Drawing.Color.Gray
        Me.lblState.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblState.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblState.ForeColor = System.Drawing.Color.Red
        Me.lblState.Location = New System.Drawing.Point(15, 372)
        Me.lblState.Name = "lblState"
        Me.lblState.Size = New System.Drawing.Size(636, 21)
        Me.lblState.TabIndex = 4
        Me.lblState.Text = "State"
        Me.lblState.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Location = New System.Drawing.Point(15, 421)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(638, 8)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(557, 440)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(94, 30)
        Me.btnClose.TabIndex = 6
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'pgbProgress
        '
        Me.pgbProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pgbProgress.Location = New System.Drawing.Point(15, 400)
        Me.pgbProgress.Name = "pgbProgress"
        Me.pgbProgress.Size = New System.Drawing.Size(636, 18)
        Me.pgbProgress.Step = 1
        Me.pgbProgress.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pgbProgress.TabIndex = 7
        Me.pgbProgress.Visible = False
        '
        'btnCopyTo
        '
        Me.btnCopyTo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCopyTo.Location = New System.Drawing.Point(15, 440)
        Me.btnCopyTo.Name = "btnCopyTo"
        Me.btnCopyTo.Size = New System.Drawing.Size(94, 30)
        Me.btnCopyTo.TabIndex = 8
        Me.btnCopyTo.Text = "Copy to ..."
        Me.btnCopyTo.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDelete.Location = New System.Drawing.Point(215, 440)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(94, 30)
        Me.btnDelete.TabIndex = 9
        Me.btnDelete.Text = "Delete"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnNewFolder
        '
        Me.btnNewFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnNewFolder.Location = New System.Drawing.Point(315, 440)
        Me.btnNewFolder.Name = "btnNewFolder"
        Me.btnNewFolder.Size = New System.Drawing.Size(94, 30)
        Me.btnNewFolder.TabIndex = 10
        Me.btnNewFolder.Text = "New folder"
        Me.btnNewFolder.UseVisualStyleBackColor = True
        '
        'btnCopyFrom
        '
        Me.btnCopyFrom.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCopyFrom.Location = New System.Drawing.Point(115, 440)
        Me.btnCopyFrom.Name = "btnCopyFrom"
        Me.btnCopyFrom.Size = New System.Drawing.Size(94, 30)
        Me.btnCopyFrom.TabIndex = 11
        Me.btnCopyFrom.Text = "Copy from ..."
        Me.btnCopyFrom.UseVisualStyleBackColor = True
        '
        'btnSetTime
        '
        Me.btnSetTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSetTime.Location = New System.Drawing.Point(415, 473)
        Me.btnSetTime.Name = "btnSetTime"
        Me.btnSetTime.Size = New System.Drawing.Size(94, 30)
        Me.btnSetTime.TabIndex = 12
        Me.btnSetTime.Text = "Set time"
        Me.btnSetTime.UseVisualStyleBackColor = True
        Me.btnSetTime.Visible = False
        '
        'btnBack
        '
        Me.btnBack.Image = My.Resources.Resources.up_16x16
        Me.btnBack.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBack.Location = New System.Drawing.Point(15, 58)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(134, 26)
        Me.btnBack.TabIndex = 3
        Me.btnBack.Text = "Up one level"
        Me.btnBack.UseVisualStyleBackColor = True
        '
        'btnExportWeighs
        '
        Me.btnExportWeighs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnExportWeighs.Location = New System.Drawing.Point(415, 440)
        Me.btnExportWeighs.Name = "btnExportWeighs"
        Me.btnExportWeighs.Size = New System.Drawing.Size(94, 30)
        Me.btnExportWeighs.TabIndex = 13
        Me.btnExportWeighs.Text = "Export weighs"
        Me.btnExportWeighs.UseVisualStyleBackColor = True
        '
        'mnuStorageDevice
        '
        Me.mnuStorageDevice.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuitmStorageDevice})
        Me.mnuStorageDevice.Location = New System.Drawing.Point(0, 0)
        Me.mnuStorageDevice.Name = "mnuStorageDevice"
        Me.mnuStorageDevice.Size = New System.Drawing.Size(665, 24)
        Me.mnuStorageDevice.TabIndex = 14
        Me.mnuStorageDevice.Text = "MenuStrip1"
        '
        'mnuitmStorageDevice
        '
        Me.mnuitmStorageDevice.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuitmPrinterPort, Me.mnuitmAuxPort, Me.mnuitmUsbKey, Me.mnuitmSdCard, Me.mnuitmUsbKeyDirect, Me.mnuitmSdCardDirect})
        Me.mnuitmStorageDevice.Name = "mnuitmStorageDevice"
        Me.mnuitmStorageDevice.Size = New System.Drawing.Size(96, 20)
        Me.mnuitmStorageDevice.Text = "Storage device"
        '
        'mnuitmPrinterPort
        '
        Me.mnuitmPrinterPort.CheckOnClick = True
        Me.mnuitmPrinterPort.Name = "mnuitmPrinterPort"
        Me.mnuitmPrinterPort.Size = New System.Drawing.Size(183, 22)
        Me.mnuitmPrinterPort.Text = "USBC on Printer Port"
        '
        'mnuitmAuxPort
        '
        Me.mnuitmAuxPort.CheckOnClick = True
        Me.mnuitmAuxPort.Name = "mnuitmAuxPort"
        Me.mnuitmAuxPort.Size = New System.Drawing.Size(183, 22)
        Me.mnuitmAuxPort.Text = "USBC on AUX Port"
        '
        'mnuitmUsbKey
        '
        Me.mnuitmUsbKey.CheckOnClick = True
        Me.mnuitmUsbKey.Name = "mnuitmUsbKey"
        Me.mnuitmUsbKey.Size = New System.Drawing.Size(183, 22)
        Me.mnuitmUsbKey.Text = "USB Key"
        '
        'mnuitmSdCard
        '
        Me.mnuitmSdCard.CheckOnClick = True
        Me.mnuitmSdCard.Name = "mnuitmSdCard"
        Me.mnuitmSdCard.Size = New System.Drawing.Size(183, 22)
        Me.mnuitmSdCard.Text = "SD Card"
        '
        'mnuitmUsbKeyDirect
        '
        Me.mnuitmUsbKeyDirect.CheckOnClick = True
        Me.mnuitmUsbKeyDirect.Name = "mnuitmUsbKeyDirect"
        Me.mnuitmUsbKeyDirect.Size = New System.Drawing.Size(183, 22)
        Me.mnuitmUsbKeyDirect.Text = "USB Key Direct"
        '
        'mnuitmSdCardDirect
        '
        Me.mnuitmSdCardDirect.CheckOnClick = True
        Me.mnuitmSdCardDirect.Name = "mnuitmSdCardDirect"
        Me.mnuitmSdCardDirect.Size = New System.Drawing.Size(183, 22)
        Me.mnuitmSdCardDirect.Text = "SD Card Direct"
        '
        'btnTest
        '
        Me.btnTest.Location = New System.Drawing.Point(191, 58)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(138, 26)
        Me.btnTest.TabIndex = 15
        Me.btnTest.Text = "Button1"
        Me.btnTest.UseVisualStyleBackColor = True
        Me.btnTest.Visible = False
        '
        'FUSBKey
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(665, 482)
        Me.Controls.Add(Me.btnTest)
        Me.Controls.Add(Me.btnExportWeighs)
        Me.Controls.Add(Me.btnSetTime)
        Me.Controls.Add(Me.btnCopyFrom)
        Me.Controls.Add(Me.btnNewFolder)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnCopyTo)
        Me.Controls.Add(Me.pgbProgress)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblState)
        Me.Controls.Add(Me.btnBack)
        Me.Controls.Add(Me.lsvFile)
        Me.Controls.Add(Me.txtpath)
        Me.Controls.Add(Me.lblPath)
        Me.Controls.Add(Me.mnuStorageDevice)
        Me.MainMenuStrip = Me.mnuStorageDevice
        Me.MaximizeBox = False
        Me.Name = "FUSBKey"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Storage device management"
        Me.mnuStorageDevice.ResumeLayout(False)
        Me.mnuStorageDevice.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblPath As Label
    Friend WithEvents txtpath As TextBox
    Friend WithEvents lsvFile As ListView
    Friend WithEvents colName As ColumnHeader
    Friend WithEvents colSize As ColumnHeader
    Friend WithEvents colDateTime As ColumnHeader
    Friend WithEvents imlFileType As ImageList
    Friend WithEvents btnBack As Button
    Friend WithEvents tmrManageUsb As Timer
    Friend WithEvents lblState As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents btnClose As Button
    Friend WithEvents pgbProgress As ProgressBar
    Friend WithEvents btnCopyTo As Button
    Friend WithEvents btnDelete As Button
    Friend WithEvents btnNewFolder As Button
    Friend WithEvents btnCopyFrom As Button
    Friend WithEvents btnSetTime As Button
    Friend WithEvents btnExportWeighs As Button
    Friend WithEvents mnuStorageDevice As MenuStrip
    Friend WithEvents mnuitmStorageDevice As ToolStripMenuItem
    Friend WithEvents mnuitmPrinterPort As ToolStripMenuItem
    Friend WithEvents mnuitmUsbKey As ToolStripMenuItem
    Friend WithEvents mnuitmSdCard As ToolStripMenuItem
    Friend WithEvents mnuitmAuxPort As ToolStripMenuItem
    Friend WithEvents btnTest As Button
    Friend WithEvents mnuitmUsbKeyDirect As ToolStripMenuItem
    Friend WithEvents mnuitmSdCardDirect As ToolStripMenuItem
End Class
