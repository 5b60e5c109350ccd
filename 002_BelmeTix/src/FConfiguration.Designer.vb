Partial Class FConfiguration
    Inherits Dallaza.FormSimpleDialog

    'Form esegue l'override del metodo Dispose di per pulire l'elenco dei componenti.
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents FB As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents UTextBoxBrowsableDB As UTextBoxBrowsable
    Friend WithEvents lblLanguage As System.Windows.Forms.Label
    Friend WithEvents cboLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents chkFastMode As System.Windows.Forms.CheckBox
    Friend WithEvents cboTerminator As System.Windows.Forms.ComboBox
    Friend WithEvents lblTerminator As System.Windows.Forms.Label
    Friend WithEvents chkLog As System.Windows.Forms.CheckBox
    Friend WithEvents chkSetupEnumeration As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoUpdate As System.Windows.Forms.CheckBox
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnDriverUpdate As System.Windows.Forms.Button
    Friend WithEvents btnSaveLog As System.Windows.Forms.Button
    Friend WithEvents btnAdvanced As System.Windows.Forms.Button
    Friend WithEvents lblAdminPwd As System.Windows.Forms.Label
    Friend WithEvents txtAdminPwd As System.Windows.Forms.TextBox
    Friend WithEvents txtConfPwd As System.Windows.Forms.TextBox
    Friend WithEvents lblConfPwd As System.Windows.Forms.Label
    Friend WithEvents chkDB As System.Windows.Forms.CheckBox
    Friend WithEvents chkPrintFormats As System.Windows.Forms.CheckBox
    Friend WithEvents chkSetup As System.Windows.Forms.CheckBox
    Friend WithEvents chkHeaders As System.Windows.Forms.CheckBox
    Friend WithEvents chkAttachments As System.Windows.Forms.CheckBox
    Friend WithEvents chkBasicApps As System.Windows.Forms.CheckBox
    Friend WithEvents chkCommunication As System.Windows.Forms.CheckBox
    Friend WithEvents lblSearching As System.Windows.Forms.Label
    Friend WithEvents tmrSearchBlink As System.Windows.Forms.Timer
    Friend WithEvents chkHideFields As System.Windows.Forms.CheckBox
    Friend WithEvents btnDriverImport As System.Windows.Forms.Button

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.FB = New System.Windows.Forms.FolderBrowserDialog
        Me.chkFastMode = New System.Windows.Forms.CheckBox
        Me.lblLanguage = New System.Windows.Forms.Label
        Me.cboLanguage = New System.Windows.Forms.ComboBox
        Me.cboTerminator = New System.Windows.Forms.ComboBox
        Me.lblTerminator = New System.Windows.Forms.Label
        Me.chkLog = New System.Windows.Forms.CheckBox
        Me.chkSetupEnumeration = New System.Windows.Forms.CheckBox
        Me.chkAutoUpdate = New System.Windows.Forms.CheckBox
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.btnDriverUpdate = New System.Windows.Forms.Button
        Me.btnSaveLog = New System.Windows.Forms.Button
        Me.btnAdvanced = New System.Windows.Forms.Button
        Me.lblAdminPwd = New System.Windows.Forms.Label
        Me.txtAdminPwd = New System.Windows.Forms.TextBox
        Me.txtConfPwd = New System.Windows.Forms.TextBox
        Me.lblConfPwd = New System.Windows.Forms.Label
        Me.chkDB = New System.Windows.Forms.CheckBox
        Me.chkPrintFormats = New System.Windows.Forms.CheckBox
        Me.chkSetup = New System.Windows.Forms.CheckBox
        Me.chkHeaders = New System.Windows.Forms.CheckBox
        Me.chkAttachments = New System.Windows.Forms.CheckBox
        Me.chkBasicApps = New System.Windows.Forms.CheckBox
        Me.chkCommunication = New System.Windows.Forms.CheckBox
        Me.lblSearching = New System.Windows.Forms.Label
        Me.tmrSearchBlink = New System.Windows.Forms.Timer(Me.components)
        Me.chkHideFields = New System.Windows.Forms.CheckBox
        Me.btnDriverImport = New System.Windows.Forms.Button
        Me.UTextBoxBrowsableDB = New BelmeTix.UTextBoxBrowsable
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(8, 450)
        Me.grpSeparator.Size = New System.Drawing.Size(428, 8)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(280, 466)
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(360, 466)
        '
        'chkFastMode
        '
        Me.chkFastMode.AutoSize = True
        Me.chkFastMode.Location = New System.Drawing.Point(8, 91)
        Me.chkFastMode.Name = "chkFastMode"
        Me.chkFastMode.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkFastMode.Size = New System.Drawing.Size(129, 17)
        Me.chkFastMode.TabIndex = 12
        Me.chkFastMode.Text = "Load List in fast mode"
        Me.chkFastMode.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblLanguage
        '
        Me.lblLanguage.Location = New System.Drawing.Point(8, 63)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(136, 16)
        Me.lblLanguage.TabIndex = 13
        Me.lblLanguage.Text = "Language"
        '
        'cboLanguage
        '
        Me.cboLanguage.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLanguage.FormattingEnabled = True
        Me.cboLanguage.Location = New System.Drawing.Point(195, 60)
        Me.cboLanguage.Name = "cboLanguage"
        Me.cboLanguage.Size = New System.Drawing.Size(237, 21)
        Me.cboLanguage.TabIndex = 14
        '
        'cboTerminator
        '
        Me.cboTerminator.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTerminator.FormattingEnabled = True
        Me.cboTerminator.Location = New System.Drawing.Point(195, 118)
        Me.cboTerminator.Name = "cboTerminator"
        Me.cboTerminator.Size = New System.Drawing.Size(161, 21)
        Me.cboTerminator.TabIndex = 15
        '
        'lblTerminator
        '
        Me.lblTerminator.Location = New System.Drawing.Point(8, 121)
        Me.lblTerminator.Name = "lblTerminator"
        Me.lblTerminator.Size = New System.Drawing.Size(136, 16)
        Me.lblTerminator.TabIndex = 16
        Me.lblTerminator.Text = "Print terminator"
        '
        'chkLog
        '
        Me.chkLog.AutoSize = True
        Me.chkLog.Location = New System.Drawing.Point(11, 147)
        Me.chkLog.Name = "chkLog"
        Me.chkLog.Size = New System.Drawing.Size(44, 17)
        Me.chkLog.TabIndex = 17
        Me.chkLog.Text = "Log"
        Me.chkLog.UseVisualStyleBackColor = True
        '
        'chkSetupEnumeration
        '
        Me.chkSetupEnumeration.AutoSize = True
        Me.chkSetupEnumeration.Location = New System.Drawing.Point(11, 173)
        Me.chkSetupEnumeration.Name = "chkSetupEnumeration"
        Me.chkSetupEnumeration.Size = New System.Drawing.Size(161, 17)
        Me.chkSetupEnumeration.TabIndex = 18
        Me.chkSetupEnumeration.Text = "Setup parameters numbering"
        Me.chkSetupEnumeration.UseVisualStyleBackColor = True
        '
        'chkAutoUpdate
        '
        Me.chkAutoUpdate.AutoSize = True
        Me.chkAutoUpdate.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkAutoUpdate.Location = New System.Drawing.Point(8, 199)
        Me.chkAutoUpdate.Name = "chkAutoUpdate"
        Me.chkAutoUpdate.Size = New System.Drawing.Size(109, 17)
        Me.chkAutoUpdate.TabIndex = 19
        Me.chkAutoUpdate.Text = "Automatic update"
        Me.chkAutoUpdate.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(195, 195)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(235, 22)
        Me.btnUpdate.TabIndex = 20
        Me.btnUpdate.Text = "Check for a new version now"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnDriverUpdate
        '
        Me.btnDriverUpdate.Location = New System.Drawing.Point(195, 223)
        Me.btnDriverUpdate.Name = "btnDriverUpdate"
        Me.btnDriverUpdate.Size = New System.Drawing.Size(235, 22)
        Me.btnDriverUpdate.TabIndex = 21
        Me.btnDriverUpdate.Text = "Check for a new driver now"
        Me.btnDriverUpdate.UseVisualStyleBackColor = True
        '
        'btnSaveLog
        '
        Me.btnSaveLog.Location = New System.Drawing.Point(195, 143)
        Me.btnSaveLog.Name = "btnSaveLog"
        Me.btnSaveLog.Size = New System.Drawing.Size(161, 22)
        Me.btnSaveLog.TabIndex = 22
        Me.btnSaveLog.Text = "Save log"
        Me.btnSaveLog.UseVisualStyleBackColor = True
        '
        'btnAdvanced
        '
        Me.btnAdvanced.Location = New System.Drawing.Point(11, 296)
        Me.btnAdvanced.Name = "btnAdvanced"
        Me.btnAdvanced.Size = New System.Drawing.Size(126, 22)
        Me.btnAdvanced.TabIndex = 23
        Me.btnAdvanced.Text = "Advanced >>"
        Me.btnAdvanced.UseVisualStyleBackColor = True
        '
        'lblAdminPwd
        '
        Me.lblAdminPwd.AutoSize = True
        Me.lblAdminPwd.Location = New System.Drawing.Point(8, 328)
        Me.lblAdminPwd.Name = "lblAdminPwd"
        Me.lblAdminPwd.Size = New System.Drawing.Size(115, 13)
        Me.lblAdminPwd.TabIndex = 24
        Me.lblAdminPwd.Text = "Administrator password"
        '
        'txtAdminPwd
        '
        Me.txtAdminPwd.Location = New System.Drawing.Point(151, 325)
        Me.txtAdminPwd.Name = "txtAdminPwd"
        Me.txtAdminPwd.Size = New System.Drawing.Size(161, 20)
        Me.txtAdminPwd.TabIndex = 25
        '
        'txtConfPwd
        '
        Me.txtConfPwd.Location = New System.Drawing.Point(151, 351)
        Me.txtConfPwd.Name = "txtConfPwd"
        Me.txtConfPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtConfPwd.Size = New System.Drawing.Size(161, 20)
        Me.txtConfPwd.TabIndex = 27
        '
        'lblConfPwd
        '
        Me.lblConfPwd.AutoSize = True
        Me.lblConfPwd.Location = New System.Drawing.Point(8, 354)
        Me.lblConfPwd.Name = "lblConfPwd"
        Me.lblConfPwd.Size = New System.Drawing.Size(90, 13)
        Me.lblConfPwd.TabIndex = 26
        Me.lblConfPwd.Text = "Confirm password"
        '
        'chkDB
        '
        Me.chkDB.AutoSize = True
        Me.chkDB.Location = New System.Drawing.Point(12, 380)
        Me.chkDB.Name = "chkDB"
        Me.chkDB.Size = New System.Drawing.Size(72, 17)
        Me.chkDB.TabIndex = 28
        Me.chkDB.Text = "Database"
        Me.chkDB.UseVisualStyleBackColor = True
        '
        'chkPrintFormats
        '
        Me.chkPrintFormats.AutoSize = True
        Me.chkPrintFormats.Location = New System.Drawing.Point(12, 403)
        Me.chkPrintFormats.Name = "chkPrintFormats"
        Me.chkPrintFormats.Size = New System.Drawing.Size(84, 17)
        Me.chkPrintFormats.TabIndex = 29
        Me.chkPrintFormats.Text = "Print formats"
        Me.chkPrintFormats.UseVisualStyleBackColor = True
        '
        'chkSetup
        '
        Me.chkSetup.AutoSize = True
        Me.chkSetup.Location = New System.Drawing.Point(164, 380)
        Me.chkSetup.Name = "chkSetup"
        Me.chkSetup.Size = New System.Drawing.Size(54, 17)
        Me.chkSetup.TabIndex = 30
        Me.chkSetup.Text = "Setup"
        Me.chkSetup.UseVisualStyleBackColor = True
        '
        'chkHeaders
        '
        Me.chkHeaders.AutoSize = True
        Me.chkHeaders.Location = New System.Drawing.Point(164, 403)
        Me.chkHeaders.Name = "chkHeaders"
        Me.chkHeaders.Size = New System.Drawing.Size(66, 17)
        Me.chkHeaders.TabIndex = 31
        Me.chkHeaders.Text = "Headers"
        Me.chkHeaders.UseVisualStyleBackColor = True
        '
        'chkAttachments
        '
        Me.chkAttachments.AutoSize = True
        Me.chkAttachments.Location = New System.Drawing.Point(164, 426)
        Me.chkAttachments.Name = "chkAttachments"
        Me.chkAttachments.Size = New System.Drawing.Size(85, 17)
        Me.chkAttachments.TabIndex = 32
        Me.chkAttachments.Text = "Attachments"
        Me.chkAttachments.UseVisualStyleBackColor = True
        '
        'chkBasicApps
        '
        Me.chkBasicApps.AutoSize = True
        Me.chkBasicApps.Location = New System.Drawing.Point(12, 426)
        Me.chkBasicApps.Name = "chkBasicApps"
        Me.chkBasicApps.Size = New System.Drawing.Size(79, 17)
        Me.chkBasicApps.TabIndex = 33
        Me.chkBasicApps.Text = "Basic Apps"
        Me.chkBasicApps.UseVisualStyleBackColor = True
        '
        'chkCommunication
        '
        Me.chkCommunication.Location = New System.Drawing.Point(296, 380)
        Me.chkCommunication.Name = "chkCommunication"
        Me.chkCommunication.Size = New System.Drawing.Size(134, 63)
        Me.chkCommunication.TabIndex = 34
        Me.chkCommunication.Text = "Communication"
        Me.chkCommunication.UseVisualStyleBackColor = True
        '
        'lblSearching
        '
        Me.lblSearching.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblSearching.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSearching.ForeColor = System.Drawing.Color.Red
        Me.lblSearching.Location = New System.Drawing.Point(12, 469)
        Me.lblSearching.Name = "lblSearching"
        Me.lblSearching.Size = New System.Drawing.Size(262, 17)
        Me.lblSearching.TabIndex = 35
        Me.lblSearching.Text = "Searching"
        Me.lblSearching.Visible = False
        '
        'tmrSearchBlink
        '
        Me.tmrSearchBlink.Interval = 500
        '
        'chkHideFields
        '
        Me.chkHideFields.AutoSize = True
        Me.chkHideFields.Location = New System.Drawing.Point(195, 173)
        Me.chkHideFields.Name = "chkHideFields"
        Me.chkHideFields.Size = New System.Drawing.Size(183, 17)
        Me.chkHideFields.TabIndex = 36
        Me.chkHideFields.Text = "Read only database fields hidden"
        Me.chkHideFields.UseVisualStyleBackColor = True
        '
        'btnDriverImport
        '
        Me.btnDriverImport.Location = New System.Drawing.Point(11, 251)
        Me.btnDriverImport.Name = "btnDriverImport"
        Me.btnDriverImport.Size = New System.Drawing.Size(161, 22)
        Me.btnDriverImport.TabIndex = 37
        Me.btnDriverImport.Text = "Import new driver"
        Me.btnDriverImport.UseVisualStyleBackColor = True
        '
        'UTextBoxBrowsableDB
        '
        Me.UTextBoxBrowsableDB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UTextBoxBrowsableDB.BrowseText = "Browse"
        Me.UTextBoxBrowsableDB.FileName = ""
        Me.UTextBoxBrowsableDB.Filter = """mdb files (*.mdb)|*.mdb|All files (*.*)|*.*"""
        Me.UTextBoxBrowsableDB.Label = "Database Path"
        Me.UTextBoxBrowsableDB.Location = New System.Drawing.Point(8, 8)
        Me.UTextBoxBrowsableDB.Name = "UTextBoxBrowsableDB"
        Me.UTextBoxBrowsableDB.Size = New System.Drawing.Size(424, 40)
        Me.UTextBoxBrowsableDB.TabIndex = 8
        '
        'FConfiguration
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(442, 492)
        Me.Controls.Add(Me.btnDriverImport)
        Me.Controls.Add(Me.chkHideFields)
        Me.Controls.Add(Me.lblSearching)
        Me.Controls.Add(Me.chkCommunication)
        Me.Controls.Add(Me.chkBasicApps)
        Me.Controls.Add(Me.chkAttachments)
        Me.Controls.Add(Me.chkHeaders)
        Me.Controls.Add(Me.chkSetup)
        Me.Controls.Add(Me.chkPrintFormats)
        Me.Controls.Add(Me.chkDB)
        Me.Controls.Add(Me.txtConfPwd)
        Me.Controls.Add(Me.lblConfPwd)
        Me.Controls.Add(Me.txtAdminPwd)
        Me.Controls.Add(Me.lblAdminPwd)
        Me.Controls.Add(Me.btnAdvanced)
        Me.Controls.Add(Me.btnSaveLog)
        Me.Controls.Add(Me.btnDriverUpdate)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.chkAutoUpdate)
        Me.Controls.Add(Me.chkSetupEnumeration)
        Me.Controls.Add(Me.chkLog)
        Me.Controls.Add(Me.lblTerminator)
        Me.Controls.Add(Me.cboTerminator)
        Me.Controls.Add(Me.cboLanguage)
        Me.Controls.Add(Me.lblLanguage)
        Me.Controls.Add(Me.chkFastMode)
        Me.Controls.Add(Me.UTextBoxBrowsableDB)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpButton = False
        Me.Name = "FConfiguration"
        Me.ResourceFile = "belmetix.resources"
        Me.ResourceName = "IconConfig"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "System's Configuration"
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.Controls.SetChildIndex(Me.UTextBoxBrowsableDB, 0)
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.chkFastMode, 0)
        Me.Controls.SetChildIndex(Me.lblLanguage, 0)
        Me.Controls.SetChildIndex(Me.cboLanguage, 0)
        Me.Controls.SetChildIndex(Me.cboTerminator, 0)
        Me.Controls.SetChildIndex(Me.lblTerminator, 0)
        Me.Controls.SetChildIndex(Me.chkLog, 0)
        Me.Controls.SetChildIndex(Me.chkSetupEnumeration, 0)
        Me.Controls.SetChildIndex(Me.chkAutoUpdate, 0)
        Me.Controls.SetChildIndex(Me.btnUpdate, 0)
        Me.Controls.SetChildIndex(Me.btnDriverUpdate, 0)
        Me.Controls.SetChildIndex(Me.btnSaveLog, 0)
        Me.Controls.SetChildIndex(Me.btnAdvanced, 0)
        Me.Controls.SetChildIndex(Me.lblAdminPwd, 0)
        Me.Controls.SetChildIndex(Me.txtAdminPwd, 0)
        Me.Controls.SetChildIndex(Me.lblConfPwd, 0)
        Me.Controls.SetChildIndex(Me.txtConfPwd, 0)
        Me.Controls.SetChildIndex(Me.chkDB, 0)
        Me.Controls.SetChildIndex(Me.chkPrintFormats, 0)
        Me.Controls.SetChildIndex(Me.chkSetup, 0)
        Me.Controls.SetChildIndex(Me.chkHeaders, 0)
        Me.Controls.SetChildIndex(Me.chkAttachments, 0)
        Me.Controls.SetChildIndex(Me.chkBasicApps, 0)
        Me.Controls.SetChildIndex(Me.chkCommunication, 0)
        Me.Controls.SetChildIndex(Me.lblSearching, 0)
        Me.Controls.SetChildIndex(Me.chkHideFields, 0)
        Me.Controls.SetChildIndex(Me.btnDriverImport, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
