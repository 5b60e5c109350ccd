Partial Class FConsole
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents TmrBlink As System.Windows.Forms.Timer
    Friend WithEvents txtBuff As System.Windows.Forms.TextBox
    Friend WithEvents cmdGetVer As System.Windows.Forms.Button
    Friend WithEvents LabelW As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents mnuShow As System.Windows.Forms.MenuItem
    Friend WithEvents mnuClose As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConfig As System.Windows.Forms.MenuItem
    Friend WithEvents pctZero As System.Windows.Forms.PictureBox
    Friend WithEvents pctTare As System.Windows.Forms.PictureBox
    Friend WithEvents pctOff As System.Windows.Forms.PictureBox
    Friend WithEvents ntfTray As System.Windows.Forms.NotifyIcon
    Friend WithEvents mnuMain As System.Windows.Forms.ContextMenu
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWeighList As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents tmrWeighList As System.Windows.Forms.Timer
    Friend WithEvents tmrSend As System.Windows.Forms.Timer
    Friend WithEvents mnuUsbKey As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents lblLoc As System.Windows.Forms.Label
    Friend WithEvents mnuUSBPort As System.Windows.Forms.MenuItem
    Private components As System.ComponentModel.IContainer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FConsole))
        Me.TmrBlink = New System.Windows.Forms.Timer(Me.components)
        Me.txtBuff = New System.Windows.Forms.TextBox
        Me.cmdGetVer = New System.Windows.Forms.Button
        Me.LabelW = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.ntfTray = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.mnuMain = New System.Windows.Forms.ContextMenu
        Me.mnuShow = New System.Windows.Forms.MenuItem
        Me.mnuConfig = New System.Windows.Forms.MenuItem
        Me.mnuUSBPort = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuWeighList = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.mnuUsbKey = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.mnuClose = New System.Windows.Forms.MenuItem
        Me.pctZero = New System.Windows.Forms.PictureBox
        Me.pctTare = New System.Windows.Forms.PictureBox
        Me.pctOff = New System.Windows.Forms.PictureBox
        Me.tmrWeighList = New System.Windows.Forms.Timer(Me.components)
        Me.tmrSend = New System.Windows.Forms.Timer(Me.components)
        Me.lblLoc = New System.Windows.Forms.Label
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctZero, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctTare, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctOff, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TmrBlink
        '
        Me.TmrBlink.Interval = 500
        '
        'txtBuff
        '
        Me.txtBuff.BackColor = System.Drawing.Color.White
        Me.txtBuff.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtBuff.Location = New System.Drawing.Point(397, 194)
        Me.txtBuff.Margin = New System.Windows.Forms.Padding(2)
        Me.txtBuff.Multiline = True
        Me.txtBuff.Name = "txtBuff"
        Me.txtBuff.ReadOnly = True
        Me.txtBuff.Size = New System.Drawing.Size(299, 38)
        Me.txtBuff.TabIndex = 3
        Me.txtBuff.Visible = False
        '
        'cmdGetVer
        '
        Me.cmdGetVer.Enabled = False
        Me.cmdGetVer.Location = New System.Drawing.Point(315, 244)
        Me.cmdGetVer.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdGetVer.Name = "cmdGetVer"
        Me.cmdGetVer.Size = New System.Drawing.Size(99, 22)
        Me.cmdGetVer.TabIndex = 4
        Me.cmdGetVer.Text = "Get Version"
        Me.cmdGetVer.Visible = False
        '
        'LabelW
        '
        Me.LabelW.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.LabelW.BackColor = System.Drawing.Color.Black
        Me.LabelW.Font = New System.Drawing.Font("Arial Narrow", 48.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelW.ForeColor = System.Drawing.Color.Red
        Me.LabelW.Location = New System.Drawing.Point(79, 72)
        Me.LabelW.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LabelW.Name = "LabelW"
        Me.LabelW.Size = New System.Drawing.Size(284, 81)
        Me.LabelW.TabIndex = 9
        Me.LabelW.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PictureBox1
        '
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(442, 263)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 10
        Me.PictureBox1.TabStop = False
        '
        'ntfTray
        '
        Me.ntfTray.ContextMenu = Me.mnuMain
        Me.ntfTray.Icon = CType(resources.GetObject("ntfTray.Icon"), System.Drawing.Icon)
        Me.ntfTray.Text = "Weigh Console"
        '
        'mnuMain
        '
        Me.mnuMain.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuShow, Me.mnuConfig, Me.mnuUSBPort, Me.MenuItem2, Me.mnuWeighList, Me.MenuItem3, Me.mnuUsbKey, Me.MenuItem4, Me.mnuClose})
        '
        'mnuShow
        '
        Me.mnuShow.Index = 0
        Me.mnuShow.Text = "Show"
        '
        'mnuConfig
        '
        Me.mnuConfig.Index = 1
        Me.mnuConfig.Text = "Config"
        '
        'mnuUSBPort
        '
        Me.mnuUSBPort.Index = 2
        Me.mnuUSBPort.Text = "USB Port"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 3
        Me.MenuItem2.Text = "-"
        '
        'mnuWeighList
        '
        Me.mnuWeighList.Index = 4
        Me.mnuWeighList.Text = "Weigh List"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 5
        Me.MenuItem3.Text = "-"
        '
        'mnuUsbKey
        '
        Me.mnuUsbKey.Index = 6
        Me.mnuUsbKey.Text = "USB key"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 7
        Me.MenuItem4.Text = "-"
        '
        'mnuClose
        '
        Me.mnuClose.Index = 8
        Me.mnuClose.Text = "Close"
        '
        'pctZero
        '
        Me.pctZero.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pctZero.Image = CType(resources.GetObject("pctZero.Image"), System.Drawing.Image)
        Me.pctZero.Location = New System.Drawing.Point(200, 11)
        Me.pctZero.Margin = New System.Windows.Forms.Padding(2)
        Me.pctZero.Name = "pctZero"
        Me.pctZero.Size = New System.Drawing.Size(42, 61)
        Me.pctZero.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pctZero.TabIndex = 11
        Me.pctZero.TabStop = False
        Me.pctZero.Visible = False
        '
        'pctTare
        '
        Me.pctTare.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pctTare.Image = CType(resources.GetObject("pctTare.Image"), System.Drawing.Image)
        Me.pctTare.Location = New System.Drawing.Point(246, 11)
        Me.pctTare.Margin = New System.Windows.Forms.Padding(2)
        Me.pctTare.Name = "pctTare"
        Me.pctTare.Size = New System.Drawing.Size(42, 61)
        Me.pctTare.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pctTare.TabIndex = 12
        Me.pctTare.TabStop = False
        Me.pctTare.Visible = False
        '
        'pctOff
        '
        Me.pctOff.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pctOff.Image = CType(resources.GetObject("pctOff.Image"), System.Drawing.Image)
        Me.pctOff.Location = New System.Drawing.Point(292, 11)
        Me.pctOff.Margin = New System.Windows.Forms.Padding(2)
        Me.pctOff.Name = "pctOff"
        Me.pctOff.Size = New System.Drawing.Size(54, 61)
        Me.pctOff.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pctOff.TabIndex = 13
        Me.pctOff.TabStop = False
        Me.pctOff.Visible = False
        '
        'tmrWeighList
        '
        '
        'tmrSend
        '
        '
        'lblLoc
        '
        Me.lblLoc.AutoSize = True
        Me.lblLoc.Location = New System.Drawing.Point(-3, 2)
        Me.lblLoc.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblLoc.Name = "lblLoc"
        Me.lblLoc.Size = New System.Drawing.Size(28, 13)
        Me.lblLoc.TabIndex = 14
        Me.lblLoc.Text = "(0,0)"
        Me.lblLoc.Visible = False
        '
        'FConsole
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(442, 263)
        Me.Controls.Add(Me.lblLoc)
        Me.Controls.Add(Me.pctOff)
        Me.Controls.Add(Me.pctTare)
        Me.Controls.Add(Me.pctZero)
        Me.Controls.Add(Me.txtBuff)
        Me.Controls.Add(Me.LabelW)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.cmdGetVer)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.Name = "FConsole"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Weigh Console"
        Me.TransparencyKey = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctZero, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctTare, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctOff, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
