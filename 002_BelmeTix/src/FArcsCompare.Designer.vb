<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FArcsCompare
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
        Me.lblOld = New System.Windows.Forms.Label()
        Me.lblNew = New System.Windows.Forms.Label()
        Me.btnLink = New System.Windows.Forms.Button()
        Me.btnUnlink = New System.Windows.Forms.Button()
        Me.pcbLink = New System.Windows.Forms.PictureBox()
        Me.lstOld = New System.Windows.Forms.ListBox()
        Me.lstNew = New System.Windows.Forms.ListBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblNoLink = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblLinkHelp = New System.Windows.Forms.Label()
        Me.lblUnlinkHelp = New System.Windows.Forms.Label()
        Me.btnLinkAll = New System.Windows.Forms.Button()
        Me.btnUnlinkAll = New System.Windows.Forms.Button()
        Me.lblLinkAllHelp = New System.Windows.Forms.Label()
        Me.lblUnlinkAllHelp = New System.Windows.Forms.Label()
        CType(Me.pcbLink, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(8, 658)
        Me.grpSeparator.Size = New System.Drawing.Size(485, 8)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(333, 674)
        Me.cmdOk.Text = "Next >"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(413, 674)
        '
        'lblOld
        '
        Me.lblOld.BackColor = System.Drawing.Color.Silver
        Me.lblOld.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblOld.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOld.Location = New System.Drawing.Point(23, 57)
        Me.lblOld.Name = "lblOld"
        Me.lblOld.Size = New System.Drawing.Size(179, 20)
        Me.lblOld.TabIndex = 3
        Me.lblOld.Text = "Present archives"
        Me.lblOld.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblNew
        '
        Me.lblNew.BackColor = System.Drawing.Color.Silver
        Me.lblNew.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblNew.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNew.Location = New System.Drawing.Point(298, 57)
        Me.lblNew.Name = "lblNew"
        Me.lblNew.Size = New System.Drawing.Size(179, 20)
        Me.lblNew.TabIndex = 5
        Me.lblNew.Text = "New archives"
        Me.lblNew.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnLink
        '
        Me.btnLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnLink.Location = New System.Drawing.Point(173, 532)
        Me.btnLink.Name = "btnLink"
        Me.btnLink.Size = New System.Drawing.Size(62, 30)
        Me.btnLink.TabIndex = 7
        Me.btnLink.Text = "Link"
        Me.btnLink.UseVisualStyleBackColor = True
        '
        'btnUnlink
        '
        Me.btnUnlink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnUnlink.Location = New System.Drawing.Point(264, 532)
        Me.btnUnlink.Name = "btnUnlink"
        Me.btnUnlink.Size = New System.Drawing.Size(62, 30)
        Me.btnUnlink.TabIndex = 8
        Me.btnUnlink.Text = "Unlink"
        Me.btnUnlink.UseVisualStyleBackColor = True
        '
        'pcbLink
        '
        Me.pcbLink.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pcbLink.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pcbLink.Location = New System.Drawing.Point(203, 80)
        Me.pcbLink.Name = "pcbLink"
        Me.pcbLink.Size = New System.Drawing.Size(93, 433)
        Me.pcbLink.TabIndex = 9
        Me.pcbLink.TabStop = False
        '
        'lstOld
        '
        Me.lstOld.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lstOld.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lstOld.FormattingEnabled = True
        Me.lstOld.Location = New System.Drawing.Point(23, 80)
        Me.lstOld.Name = "lstOld"
        Me.lstOld.Size = New System.Drawing.Size(179, 433)
        Me.lstOld.TabIndex = 10
        '
        'lstNew
        '
        Me.lstNew.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lstNew.FormattingEnabled = True
        Me.lstNew.Location = New System.Drawing.Point(298, 80)
        Me.lstNew.Name = "lstNew"
        Me.lstNew.Size = New System.Drawing.Size(179, 433)
        Me.lstNew.TabIndex = 11
        '
        'lblTitle
        '
        Me.lblTitle.Location = New System.Drawing.Point(23, 9)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(454, 38)
        Me.lblTitle.TabIndex = 12
        Me.lblTitle.Text = "Compare the present archive names with the new archive names and link them as des" & _
            "ired." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "The data of an archive w" & _
            "ill be copied to the linked one." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "If an ar" & _
            "chive has no link will be empty."
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.BackColor = System.Drawing.Color.Red
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label1.Location = New System.Drawing.Point(20, 635)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(22, 17)
        Me.Label1.TabIndex = 13
        '
        'lblNoLink
        '
        Me.lblNoLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblNoLink.AutoSize = True
        Me.lblNoLink.Location = New System.Drawing.Point(79, 638)
        Me.lblNoLink.Name = "lblNoLink"
        Me.lblNoLink.Size = New System.Drawing.Size(96, 13)
        Me.lblNoLink.TabIndex = 14
        Me.lblNoLink.Text = "Non linked archive"
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.Color.Magenta
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label2.Location = New System.Drawing.Point(48, 635)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(22, 17)
        Me.Label2.TabIndex = 15
        '
        'lblLinkHelp
        '
        Me.lblLinkHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLinkHelp.Location = New System.Drawing.Point(26, 522)
        Me.lblLinkHelp.Name = "lblLinkHelp"
        Me.lblLinkHelp.Size = New System.Drawing.Size(141, 48)
        Me.lblLinkHelp.TabIndex = 16
        Me.lblLinkHelp.Text = "To Link: Choose an element on the left and one on the right and press Link"
        Me.lblLinkHelp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblUnlinkHelp
        '
        Me.lblUnlinkHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblUnlinkHelp.Location = New System.Drawing.Point(325, 522)
        Me.lblUnlinkHelp.Name = "lblUnlinkHelp"
        Me.lblUnlinkHelp.Size = New System.Drawing.Size(141, 48)
        Me.lblUnlinkHelp.TabIndex = 17
        Me.lblUnlinkHelp.Text = "To Unlink: Choose an element on the left and press Unlink"
        Me.lblUnlinkHelp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnLinkAll
        '
        Me.btnLinkAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnLinkAll.Location = New System.Drawing.Point(173, 585)
        Me.btnLinkAll.Name = "btnLinkAll"
        Me.btnLinkAll.Size = New System.Drawing.Size(62, 30)
        Me.btnLinkAll.TabIndex = 18
        Me.btnLinkAll.Text = "Link all"
        Me.btnLinkAll.UseVisualStyleBackColor = True
        '
        'btnUnlinkAll
        '
        Me.btnUnlinkAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnUnlinkAll.Location = New System.Drawing.Point(264, 585)
        Me.btnUnlinkAll.Name = "btnUnlinkAll"
        Me.btnUnlinkAll.Size = New System.Drawing.Size(62, 30)
        Me.btnUnlinkAll.TabIndex = 19
        Me.btnUnlinkAll.Text = "Unlink all"
        Me.btnUnlinkAll.UseVisualStyleBackColor = True
        '
        'lblLinkAllHelp
        '
        Me.lblLinkAllHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLinkAllHelp.Location = New System.Drawing.Point(26, 574)
        Me.lblLinkAllHelp.Name = "lblLinkAllHelp"
        Me.lblLinkAllHelp.Size = New System.Drawing.Size(141, 48)
        Me.lblLinkAllHelp.TabIndex = 20
        Me.lblLinkAllHelp.Text = "Links every element on the left with the element on the same line on the right"
        Me.lblLinkAllHelp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblUnlinkAllHelp
        '
        Me.lblUnlinkAllHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblUnlinkAllHelp.Location = New System.Drawing.Point(325, 574)
        Me.lblUnlinkAllHelp.Name = "lblUnlinkAllHelp"
        Me.lblUnlinkAllHelp.Size = New System.Drawing.Size(141, 48)
        Me.lblUnlinkAllHelp.TabIndex = 21
        Me.lblUnlinkAllHelp.Text = "Unlinks all the elements"
        Me.lblUnlinkAllHelp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FArcsCompare
        '
        Me.ClientSize = New System.Drawing.Size(497, 703)
        Me.Controls.Add(Me.lblUnlinkAllHelp)
        Me.Controls.Add(Me.lblLinkAllHelp)
        Me.Controls.Add(Me.btnUnlinkAll)
        Me.Controls.Add(Me.btnLinkAll)
        Me.Controls.Add(Me.lblUnlinkHelp)
        Me.Controls.Add(Me.lblLinkHelp)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblNoLink)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lstNew)
        Me.Controls.Add(Me.lstOld)
        Me.Controls.Add(Me.pcbLink)
        Me.Controls.Add(Me.btnUnlink)
        Me.Controls.Add(Me.btnLink)
        Me.Controls.Add(Me.lblNew)
        Me.Controls.Add(Me.lblOld)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpButton = False
        Me.Name = "FArcsCompare"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Check archive names"
        Me.Controls.SetChildIndex(Me.lblOld, 0)
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.Controls.SetChildIndex(Me.lblNew, 0)
        Me.Controls.SetChildIndex(Me.btnLink, 0)
        Me.Controls.SetChildIndex(Me.btnUnlink, 0)
        Me.Controls.SetChildIndex(Me.pcbLink, 0)
        Me.Controls.SetChildIndex(Me.lstOld, 0)
        Me.Controls.SetChildIndex(Me.lstNew, 0)
        Me.Controls.SetChildIndex(Me.lblTitle, 0)
        Me.Controls.SetChildIndex(Me.Label1, 0)
        Me.Controls.SetChildIndex(Me.lblNoLink, 0)
        Me.Controls.SetChildIndex(Me.Label2, 0)
        Me.Controls.SetChildIndex(Me.lblLinkHelp, 0)
        Me.Controls.SetChildIndex(Me.lblUnlinkHelp, 0)
        Me.Controls.SetChildIndex(Me.btnLinkAll, 0)
        Me.Controls.SetChildIndex(Me.btnUnlinkAll, 0)
        Me.Controls.SetChildIndex(Me.lblLinkAllHelp, 0)
        Me.Controls.SetChildIndex(Me.lblUnlinkAllHelp, 0)
        CType(Me.pcbLink, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblOld As System.Windows.Forms.Label
    Friend WithEvents lblNew As System.Windows.Forms.Label
    Friend WithEvents btnLink As System.Windows.Forms.Button
    Friend WithEvents btnUnlink As System.Windows.Forms.Button
    Friend WithEvents pcbLink As System.Windows.Forms.PictureBox
    Friend WithEvents lstOld As System.Windows.Forms.ListBox
    Friend WithEvents lstNew As System.Windows.Forms.ListBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblNoLink As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblLinkHelp As System.Windows.Forms.Label
    Friend WithEvents lblUnlinkHelp As System.Windows.Forms.Label
    Friend WithEvents btnLinkAll As System.Windows.Forms.Button
    Friend WithEvents btnUnlinkAll As System.Windows.Forms.Button
    Friend WithEvents lblLinkAllHelp As System.Windows.Forms.Label
    Friend WithEvents lblUnlinkAllHelp As System.Windows.Forms.Label
End Class
