Partial Class FTable
    Inherits Dallaza.FormSimpleDialog

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FTable))
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.cmdWrite = New System.Windows.Forms.Button()
        Me.CMDRead = New System.Windows.Forms.Button()
        Me.cmdDelete = New System.Windows.Forms.Button()
        Me.cmdEdit = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.cmdReadSingle = New System.Windows.Forms.Button()
        Me.cmdWriteSingle = New System.Windows.Forms.Button()
        Me.CMDPrint = New System.Windows.Forms.Button()
        Me.cmdUp = New System.Windows.Forms.Button()
        Me.cmdDown = New System.Windows.Forms.Button()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.cmdCompact = New System.Windows.Forms.Button()
        Me.tmrTxRx = New System.Windows.Forms.Timer(Me.components)
        Me.btnPasteRecord = New System.Windows.Forms.Button()
        Me.btnCopyRecord = New System.Windows.Forms.Button()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.dlgSave = New System.Windows.Forms.SaveFileDialog()
        Me.dlgOpen = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(8, 511)
        Me.grpSeparator.Size = New System.Drawing.Size(782, 8)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(630, 527)
        Me.cmdOk.Text = DTXT_TABLE_SAVE
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(710, 527)
        Me.cmdCancel.Text = DTXT_TABLE_EXIT
        '
        'ListView1
        '
        Me.ListView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListView1.FullRowSelect = True
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New System.Drawing.Point(8, 8)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(660, 495)
        Me.ListView1.TabIndex = 0
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'cmdWrite
        '
        Me.cmdWrite.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdWrite.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cmdWrite.Enabled = False
        Me.cmdWrite.Location = New System.Drawing.Point(350, 524)
        Me.cmdWrite.Name = "cmdWrite"
        Me.cmdWrite.Size = New System.Drawing.Size(75, 24)
        Me.cmdWrite.TabIndex = 4
        Me.cmdWrite.Text = DTXT_TABLE_SEND
        '
        'CMDRead
        '
        Me.CMDRead.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMDRead.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.CMDRead.Location = New System.Drawing.Point(430, 524)
        Me.CMDRead.Name = "CMDRead"
        Me.CMDRead.Size = New System.Drawing.Size(75, 24)
        Me.CMDRead.TabIndex = 5
        Me.CMDRead.Text = DTXT_TABLE_GET
        '
        'cmdDelete
        '
        Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDelete.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cmdDelete.Enabled = False
        Me.cmdDelete.Location = New System.Drawing.Point(677, 40)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(113, 32)
        Me.cmdDelete.TabIndex = 3
        Me.cmdDelete.Text = "Clear selected records"
        '
        'cmdEdit
        '
        Me.cmdEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEdit.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cmdEdit.Enabled = False
        Me.cmdEdit.Location = New System.Drawing.Point(677, 8)
        Me.cmdEdit.Name = "cmdEdit"
        Me.cmdEdit.Size = New System.Drawing.Size(113, 32)
        Me.cmdEdit.TabIndex = 2
        Me.cmdEdit.Text = DTXT_TABLE_EDIT_RECORD
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(8, 528)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(334, 16)
        Me.ProgressBar1.TabIndex = 8
        Me.ProgressBar1.Visible = False
        '
        'cmdReadSingle
        '
        Me.cmdReadSingle.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdReadSingle.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cmdReadSingle.Enabled = False
        Me.cmdReadSingle.Location = New System.Drawing.Point(677, 83)
        Me.cmdReadSingle.Name = "cmdReadSingle"
        Me.cmdReadSingle.Size = New System.Drawing.Size(113, 32)
        Me.cmdReadSingle.TabIndex = 9
        Me.cmdReadSingle.Text = "Get selected records"
        '
        'cmdWriteSingle
        '
        Me.cmdWriteSingle.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdWriteSingle.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.cmdWriteSingle.Enabled = False
        Me.cmdWriteSingle.Location = New System.Drawing.Point(677, 115)
        Me.cmdWriteSingle.Name = "cmdWriteSingle"
        Me.cmdWriteSingle.Size = New System.Drawing.Size(113, 32)
        Me.cmdWriteSingle.TabIndex = 10
        Me.cmdWriteSingle.Text = "Send selected records"
        '
        'CMDPrint
        '
        Me.CMDPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMDPrint.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CMDPrint.Location = New System.Drawing.Point(510, 524)
        Me.CMDPrint.Name = "CMDPrint"
        Me.CMDPrint.Size = New System.Drawing.Size(75, 24)
        Me.CMDPrint.TabIndex = 11
        Me.CMDPrint.Text = DTXT_TABLE_PRINT
        '
        'cmdUp
        '
        Me.cmdUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdUp.Image = CType(resources.GetObject("cmdUp.Image"), System.Drawing.Image)
        Me.cmdUp.Location = New System.Drawing.Point(677, 158)
        Me.cmdUp.Name = "cmdUp"
        Me.cmdUp.Size = New System.Drawing.Size(113, 32)
        Me.cmdUp.TabIndex = 12
        '
        'cmdDown
        '
        Me.cmdDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDown.Image = CType(resources.GetObject("cmdDown.Image"), System.Drawing.Image)
        Me.cmdDown.Location = New System.Drawing.Point(677, 190)
        Me.cmdDown.Name = "cmdDown"
        Me.cmdDown.Size = New System.Drawing.Size(113, 32)
        Me.cmdDown.TabIndex = 13
        Me.cmdDown.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblProgress
        '
        Me.lblProgress.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblProgress.Location = New System.Drawing.Point(674, 425)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(115, 78)
        Me.lblProgress.TabIndex = 14
        Me.lblProgress.Text = "Transmitting record:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "5/1000" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Remaining time:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "1:30"
        Me.lblProgress.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.lblProgress.Visible = False
        '
        'cmdCompact
        '
        Me.cmdCompact.Location = New System.Drawing.Point(677, 308)
        Me.cmdCompact.Name = "cmdCompact"
        Me.cmdCompact.Size = New System.Drawing.Size(113, 32)
        Me.cmdCompact.TabIndex = 15
        Me.cmdCompact.Text = DTXT_TABLE_MAKE_COMAPCT
        Me.cmdCompact.UseVisualStyleBackColor = True
        '
        'btnPasteRecord
        '
        Me.btnPasteRecord.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPasteRecord.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btnPasteRecord.Enabled = False
        Me.btnPasteRecord.Location = New System.Drawing.Point(677, 265)
        Me.btnPasteRecord.Name = "btnPasteRecord"
        Me.btnPasteRecord.Size = New System.Drawing.Size(113, 32)
        Me.btnPasteRecord.TabIndex = 17
        Me.btnPasteRecord.Text = DTXT_PASTE_RECORD
        '
        'btnCopyRecord
        '
        Me.btnCopyRecord.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCopyRecord.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btnCopyRecord.Enabled = False
        Me.btnCopyRecord.Location = New System.Drawing.Point(677, 233)
        Me.btnCopyRecord.Name = "btnCopyRecord"
        Me.btnCopyRecord.Size = New System.Drawing.Size(113, 32)
        Me.btnCopyRecord.TabIndex = 16
        Me.btnCopyRecord.Text = DTXT_COPY_RECORD
        '
        'btnExport
        '
        Me.btnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExport.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btnExport.Location = New System.Drawing.Point(677, 383)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(113, 32)
        Me.btnExport.TabIndex = 21
        Me.btnExport.Text = "Export"
        '
        'btnImport
        '
        Me.btnImport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnImport.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btnImport.Location = New System.Drawing.Point(677, 351)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(113, 32)
        Me.btnImport.TabIndex = 20
        Me.btnImport.Text = "Import"
        '
        'dlgSave
        '
        Me.dlgSave.Filter = "CSV File (*.csv)|*.csv|XML File (*.xml)|*.xml"
        '
        'dlgOpen
        '
        Me.dlgOpen.DefaultExt = "csv"
        Me.dlgOpen.Filter = "CSV File (*.csv)|*.csv"
        '
        'FTable
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(800, 553)
        Me.Controls.Add(Me.btnExport)
        Me.Controls.Add(Me.btnImport)
        Me.Controls.Add(Me.btnPasteRecord)
        Me.Controls.Add(Me.btnCopyRecord)
        Me.Controls.Add(Me.cmdCompact)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.cmdDown)
        Me.Controls.Add(Me.cmdUp)
        Me.Controls.Add(Me.CMDPrint)
        Me.Controls.Add(Me.cmdWriteSingle)
        Me.Controls.Add(Me.cmdReadSingle)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.cmdDelete)
        Me.Controls.Add(Me.cmdEdit)
        Me.Controls.Add(Me.cmdWrite)
        Me.Controls.Add(Me.CMDRead)
        Me.Controls.Add(Me.ListView1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FTable"
        Me.ResourceFile = "belmetix.resources"
        Me.ResourceName = "IconTable"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Table Management"
        Me.Controls.SetChildIndex(Me.ListView1, 0)
        Me.Controls.SetChildIndex(Me.CMDRead, 0)
        Me.Controls.SetChildIndex(Me.cmdWrite, 0)
        Me.Controls.SetChildIndex(Me.cmdEdit, 0)
        Me.Controls.SetChildIndex(Me.cmdDelete, 0)
        Me.Controls.SetChildIndex(Me.ProgressBar1, 0)
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.Controls.SetChildIndex(Me.cmdReadSingle, 0)
        Me.Controls.SetChildIndex(Me.cmdWriteSingle, 0)
        Me.Controls.SetChildIndex(Me.CMDPrint, 0)
        Me.Controls.SetChildIndex(Me.cmdUp, 0)
        Me.Controls.SetChildIndex(Me.cmdDown, 0)
        Me.Controls.SetChildIndex(Me.lblProgress, 0)
        Me.Controls.SetChildIndex(Me.cmdCompact, 0)
        Me.Controls.SetChildIndex(Me.btnCopyRecord, 0)
        Me.Controls.SetChildIndex(Me.btnPasteRecord, 0)
        Me.Controls.SetChildIndex(Me.btnImport, 0)
        Me.Controls.SetChildIndex(Me.btnExport, 0)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmdCompact As System.Windows.Forms.Button
    Friend WithEvents tmrTxRx As System.Windows.Forms.Timer
    Friend WithEvents btnPasteRecord As System.Windows.Forms.Button
    Friend WithEvents btnCopyRecord As System.Windows.Forms.Button
    Friend WithEvents btnExport As System.Windows.Forms.Button
    Friend WithEvents btnImport As System.Windows.Forms.Button
    Friend WithEvents dlgSave As System.Windows.Forms.SaveFileDialog
    Friend WithEvents dlgOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents cmdWrite As System.Windows.Forms.Button
    Friend WithEvents CMDRead As System.Windows.Forms.Button
    Friend WithEvents cmdDelete As System.Windows.Forms.Button
    Friend WithEvents cmdEdit As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents cmdReadSingle As System.Windows.Forms.Button
    Friend WithEvents cmdWriteSingle As System.Windows.Forms.Button
    Friend WithEvents CMDPrint As System.Windows.Forms.Button
    Friend WithEvents cmdUp As System.Windows.Forms.Button
    Friend WithEvents cmdDown As System.Windows.Forms.Button
End Class
