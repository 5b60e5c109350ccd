<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lstKey As System.Windows.Forms.ListBox
    Friend WithEvents grpModifiers As System.Windows.Forms.GroupBox
    Friend WithEvents chkSHIFT As System.Windows.Forms.CheckBox
    Friend WithEvents chkALT As System.Windows.Forms.CheckBox
    Friend WithEvents chkCTRL As System.Windows.Forms.CheckBox
    Friend WithEvents grpFooter As System.Windows.Forms.GroupBox
    Friend WithEvents rbtTAB As System.Windows.Forms.RadioButton
    Friend WithEvents rbtCRLF As System.Windows.Forms.RadioButton
    Friend WithEvents rbtCR As System.Windows.Forms.RadioButton
    Friend WithEvents rbtNone As System.Windows.Forms.RadioButton
    Friend WithEvents chkUM As System.Windows.Forms.CheckBox
    Friend WithEvents lblSerialPort As System.Windows.Forms.Label
    Friend WithEvents btnConfig As System.Windows.Forms.Button
    Friend WithEvents chkStartMode As System.Windows.Forms.CheckBox
    Friend WithEvents lblLanguage As System.Windows.Forms.Label
    Friend WithEvents cboLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents chkPID As System.Windows.Forms.CheckBox
    Friend WithEvents btnFields As System.Windows.Forms.Button
    Friend WithEvents btnClearHk As System.Windows.Forms.Button
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents txtIntervalTime As System.Windows.Forms.TextBox
    Friend WithEvents chkStability As System.Windows.Forms.CheckBox
    Friend WithEvents chkDirect As System.Windows.Forms.CheckBox
    Friend WithEvents chkShiftDigits As System.Windows.Forms.CheckBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lstKey = New System.Windows.Forms.ListBox()
        Me.grpModifiers = New System.Windows.Forms.GroupBox()
        Me.chkSHIFT = New System.Windows.Forms.CheckBox()
        Me.chkALT = New System.Windows.Forms.CheckBox()
        Me.chkCTRL = New System.Windows.Forms.CheckBox()
        Me.grpFooter = New System.Windows.Forms.GroupBox()
        Me.rbtNone = New System.Windows.Forms.RadioButton()
        Me.rbtTAB = New System.Windows.Forms.RadioButton()
        Me.rbtCRLF = New System.Windows.Forms.RadioButton()
        Me.rbtCR = New System.Windows.Forms.RadioButton()
        Me.chkUM = New System.Windows.Forms.CheckBox()
        Me.lblSerialPort = New System.Windows.Forms.Label()
        Me.btnConfig = New System.Windows.Forms.Button()
        Me.chkStartMode = New System.Windows.Forms.CheckBox()
        Me.lblLanguage = New System.Windows.Forms.Label()
        Me.cboLanguage = New System.Windows.Forms.ComboBox()
        Me.chkPID = New System.Windows.Forms.CheckBox()
        Me.btnFields = New System.Windows.Forms.Button()
        Me.btnClearHk = New System.Windows.Forms.Button()
        Me.lblTime = New System.Windows.Forms.Label()
        Me.txtIntervalTime = New System.Windows.Forms.TextBox()
        Me.chkStability = New System.Windows.Forms.CheckBox()
        Me.chkDirect = New System.Windows.Forms.CheckBox()
        Me.chkShiftDigits = New System.Windows.Forms.CheckBox()
        Me.grpModifiers.SuspendLayout()
        Me.grpFooter.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.Location = New System.Drawing.Point(184, 449)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(80, 24)
        Me.cmdOk.TabIndex = 4
        Me.cmdOk.Text = "OK"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 433)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(352, 8)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(272, 449)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(80, 24)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "Cancel"
        '
        'lstKey
        '
        Me.lstKey.Location = New System.Drawing.Point(176, 16)
        Me.lstKey.Name = "lstKey"
        Me.lstKey.Size = New System.Drawing.Size(112, 108)
        Me.lstKey.TabIndex = 7
        '
        'grpModifiers
        '
        Me.grpModifiers.Controls.Add(Me.chkSHIFT)
        Me.grpModifiers.Controls.Add(Me.chkALT)
        Me.grpModifiers.Controls.Add(Me.chkCTRL)
        Me.grpModifiers.Location = New System.Drawing.Point(16, 16)
        Me.grpModifiers.Name = "grpModifiers"
        Me.grpModifiers.Size = New System.Drawing.Size(144, 108)
        Me.grpModifiers.TabIndex = 8
        Me.grpModifiers.TabStop = False
        Me.grpModifiers.Text = "Control Key"
        '
        'chkSHIFT
        '
        Me.chkSHIFT.Location = New System.Drawing.Point(16, 72)
        Me.chkSHIFT.Name = "chkSHIFT"
        Me.chkSHIFT.Size = New System.Drawing.Size(104, 24)
        Me.chkSHIFT.TabIndex = 5
        Me.chkSHIFT.Text = "SHIFT"
        '
        'chkALT
        '
        Me.chkALT.Location = New System.Drawing.Point(16, 48)
        Me.chkALT.Name = "chkALT"
        Me.chkALT.Size = New System.Drawing.Size(104, 24)
        Me.chkALT.TabIndex = 4
        Me.chkALT.Text = "ALT"
        '
        'chkCTRL
        '
        Me.chkCTRL.Location = New System.Drawing.Point(16, 24)
        Me.chkCTRL.Name = "chkCTRL"
        Me.chkCTRL.Size = New System.Drawing.Size(104, 24)
        Me.chkCTRL.TabIndex = 3
        Me.chkCTRL.Text = "CTRL"
        '
        'grpFooter
        '
        Me.grpFooter.Controls.Add(Me.rbtNone)
        Me.grpFooter.Controls.Add(Me.rbtTAB)
        Me.grpFooter.Controls.Add(Me.rbtCRLF)
        Me.grpFooter.Controls.Add(Me.rbtCR)
        Me.grpFooter.Location = New System.Drawing.Point(16, 156)
        Me.grpFooter.Name = "grpFooter"
        Me.grpFooter.Size = New System.Drawing.Size(336, 48)
        Me.grpFooter.TabIndex = 9
        Me.grpFooter.TabStop = False
        Me.grpFooter.Text = "Footer"
        '
        'rbtNone
        '
        Me.rbtNone.Location = New System.Drawing.Point(256, 16)
        Me.rbtNone.Name = "rbtNone"
        Me.rbtNone.Size = New System.Drawing.Size(72, 24)
        Me.rbtNone.TabIndex = 3
        Me.rbtNone.Text = "None"
        '
        'rbtTAB
        '
        Me.rbtTAB.Location = New System.Drawing.Point(176, 16)
        Me.rbtTAB.Name = "rbtTAB"
        Me.rbtTAB.Size = New System.Drawing.Size(56, 24)
        Me.rbtTAB.TabIndex = 2
        Me.rbtTAB.Text = "TAB"
        '
        'rbtCRLF
        '
        Me.rbtCRLF.Location = New System.Drawing.Point(96, 16)
        Me.rbtCRLF.Name = "rbtCRLF"
        Me.rbtCRLF.Size = New System.Drawing.Size(56, 24)
        Me.rbtCRLF.TabIndex = 1
        Me.rbtCRLF.Text = "CRLF"
        '
        'rbtCR
        '
        Me.rbtCR.Location = New System.Drawing.Point(16, 16)
        Me.rbtCR.Name = "rbtCR"
        Me.rbtCR.Size = New System.Drawing.Size(56, 24)
        Me.rbtCR.TabIndex = 0
        Me.rbtCR.Text = "CR"
        '
        'chkUM
        '
        Me.chkUM.Location = New System.Drawing.Point(16, 212)
        Me.chkUM.Name = "chkUM"
        Me.chkUM.Size = New System.Drawing.Size(200, 24)
        Me.chkUM.TabIndex = 10
        Me.chkUM.Text = "Send ""Unite misure"" (g, kg, etc...)"
        '
        'lblSerialPort
        '
        Me.lblSerialPort.BackColor = System.Drawing.SystemColors.Info
        Me.lblSerialPort.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSerialPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSerialPort.ForeColor = System.Drawing.SystemColors.Highlight
        Me.lblSerialPort.Location = New System.Drawing.Point(16, 348)
        Me.lblSerialPort.Name = "lblSerialPort"
        Me.lblSerialPort.Size = New System.Drawing.Size(272, 18)
        Me.lblSerialPort.TabIndex = 11
        Me.lblSerialPort.Text = "COM Parameter:"
        '
        'btnConfig
        '
        Me.btnConfig.Location = New System.Drawing.Point(296, 345)
        Me.btnConfig.Name = "btnConfig"
        Me.btnConfig.Size = New System.Drawing.Size(56, 41)
        Me.btnConfig.TabIndex = 12
        Me.btnConfig.Text = "Config..."
        '
        'chkStartMode
        '
        Me.chkStartMode.Location = New System.Drawing.Point(16, 368)
        Me.chkStartMode.Name = "chkStartMode"
        Me.chkStartMode.Size = New System.Drawing.Size(200, 24)
        Me.chkStartMode.TabIndex = 13
        Me.chkStartMode.Text = "Start iconized"
        '
        'lblLanguage
        '
        Me.lblLanguage.AutoSize = True
        Me.lblLanguage.Location = New System.Drawing.Point(13, 395)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(55, 13)
        Me.lblLanguage.TabIndex = 14
        Me.lblLanguage.Text = "Language"
        '
        'cboLanguage
        '
        Me.cboLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLanguage.FormattingEnabled = True
        Me.cboLanguage.Location = New System.Drawing.Point(87, 392)
        Me.cboLanguage.Name = "cboLanguage"
        Me.cboLanguage.Size = New System.Drawing.Size(265, 21)
        Me.cboLanguage.TabIndex = 15
        '
        'chkPID
        '
        Me.chkPID.Location = New System.Drawing.Point(16, 234)
        Me.chkPID.Name = "chkPID"
        Me.chkPID.Size = New System.Drawing.Size(200, 24)
        Me.chkPID.TabIndex = 16
        Me.chkPID.Text = "Alibi Memory PID"
        '
        'btnFields
        '
        Me.btnFields.Location = New System.Drawing.Point(296, 233)
        Me.btnFields.Name = "btnFields"
        Me.btnFields.Size = New System.Drawing.Size(56, 24)
        Me.btnFields.TabIndex = 17
        Me.btnFields.Text = "Fields"
        Me.btnFields.UseVisualStyleBackColor = True
        '
        'btnClearHk
        '
        Me.btnClearHk.Location = New System.Drawing.Point(296, 16)
        Me.btnClearHk.Name = "btnClearHk"
        Me.btnClearHk.Size = New System.Drawing.Size(56, 24)
        Me.btnClearHk.TabIndex = 18
        Me.btnClearHk.Text = "Clear"
        Me.btnClearHk.UseVisualStyleBackColor = True
        '
        'lblTime
        '
        Me.lblTime.AutoSize = True
        Me.lblTime.Location = New System.Drawing.Point(13, 320)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(78, 13)
        Me.lblTime.TabIndex = 19
        Me.lblTime.Text = "Interval time (s)"
        '
        'txtIntervalTime
        '
        Me.txtIntervalTime.Location = New System.Drawing.Point(112, 317)
        Me.txtIntervalTime.Name = "txtIntervalTime"
        Me.txtIntervalTime.Size = New System.Drawing.Size(71, 20)
        Me.txtIntervalTime.TabIndex = 20
        Me.txtIntervalTime.Text = "0.00"
        '
        'chkStability
        '
        Me.chkStability.Location = New System.Drawing.Point(16, 256)
        Me.chkStability.Name = "chkStability"
        Me.chkStability.Size = New System.Drawing.Size(200, 24)
        Me.chkStability.TabIndex = 21
        Me.chkStability.Text = "Send stable weights only"
        '
        'chkDirect
        '
        Me.chkDirect.Location = New System.Drawing.Point(16, 280)
        Me.chkDirect.Name = "chkDirect"
        Me.chkDirect.Size = New System.Drawing.Size(99, 24)
        Me.chkDirect.TabIndex = 22
        Me.chkDirect.Text = "Direct"
        '
        'chkShiftDigits
        '
        Me.chkShiftDigits.Location = New System.Drawing.Point(152, 280)
        Me.chkShiftDigits.Name = "chkShiftDigits"
        Me.chkShiftDigits.Size = New System.Drawing.Size(96, 24)
        Me.chkShiftDigits.TabIndex = 23
        Me.chkShiftDigits.Text = "Shift+Digit"
        '
        'FConfig
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(368, 480)
        Me.ControlBox = False
        Me.Controls.Add(Me.chkShiftDigits)
        Me.Controls.Add(Me.chkDirect)
        Me.Controls.Add(Me.chkStability)
        Me.Controls.Add(Me.txtIntervalTime)
        Me.Controls.Add(Me.lblTime)
        Me.Controls.Add(Me.btnClearHk)
        Me.Controls.Add(Me.btnFields)
        Me.Controls.Add(Me.chkPID)
        Me.Controls.Add(Me.cboLanguage)
        Me.Controls.Add(Me.lblLanguage)
        Me.Controls.Add(Me.chkStartMode)
        Me.Controls.Add(Me.btnConfig)
        Me.Controls.Add(Me.lblSerialPort)
        Me.Controls.Add(Me.chkUM)
        Me.Controls.Add(Me.grpFooter)
        Me.Controls.Add(Me.grpModifiers)
        Me.Controls.Add(Me.lstKey)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FConfig"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Weigh Console - Config"
        Me.grpModifiers.ResumeLayout(False)
        Me.grpFooter.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
