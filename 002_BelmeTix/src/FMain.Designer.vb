<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FMain
    Inherits System.Windows.Forms.Form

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

    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConfiguration As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPort As System.Windows.Forms.MenuItem
    Friend WithEvents mnuComEnabled As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPrintPreview As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPageSetup As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileSep2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFtp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuXMLs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileSep3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNew As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditItem As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDelete As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSave As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuUndo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRedo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditSep2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCut As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPaste As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditSep3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFind As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFindNext As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFindPrevious As System.Windows.Forms.MenuItem
    Friend WithEvents mnuReplace As System.Windows.Forms.MenuItem
    Friend WithEvents mnuView As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewBig As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewSmall As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewDetails As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRefresh As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuVersion As System.Windows.Forms.MenuItem
    Friend WithEvents sbrStatus As System.Windows.Forms.StatusBar
    Friend WithEvents sbpMessage As System.Windows.Forms.StatusBarPanel
    Friend WithEvents sbpProgress As System.Windows.Forms.StatusBarPanel
    Friend WithEvents sbpPort As System.Windows.Forms.StatusBarPanel
    Friend WithEvents sbpDriver As System.Windows.Forms.StatusBarPanel
    Friend WithEvents UData1 As UData

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.mnuFile = New System.Windows.Forms.MenuItem()
        Me.mnuConfiguration = New System.Windows.Forms.MenuItem()
        Me.mnuPort = New System.Windows.Forms.MenuItem()
        Me.mnuComEnabled = New System.Windows.Forms.MenuItem()
        Me.mnuFileSep1 = New System.Windows.Forms.MenuItem()
        Me.mnuPrintPreview = New System.Windows.Forms.MenuItem()
        Me.mnuPageSetup = New System.Windows.Forms.MenuItem()
        Me.mnuFileSep2 = New System.Windows.Forms.MenuItem()
        Me.mnuFtp = New System.Windows.Forms.MenuItem()
        Me.mnuXMLs = New System.Windows.Forms.MenuItem()
        Me.mnuFileSep3 = New System.Windows.Forms.MenuItem()
        Me.mnuExit = New System.Windows.Forms.MenuItem()
        Me.mnuEdit = New System.Windows.Forms.MenuItem()
        Me.mnuNew = New System.Windows.Forms.MenuItem()
        Me.mnuEditItem = New System.Windows.Forms.MenuItem()
        Me.mnuDelete = New System.Windows.Forms.MenuItem()
        Me.mnuSave = New System.Windows.Forms.MenuItem()
        Me.mnuEditSep1 = New System.Windows.Forms.MenuItem()
        Me.mnuUndo = New System.Windows.Forms.MenuItem()
        Me.mnuRedo = New System.Windows.Forms.MenuItem()
        Me.mnuEditSep2 = New System.Windows.Forms.MenuItem()
        Me.mnuCut = New System.Windows.Forms.MenuItem()
        Me.mnuCopy = New System.Windows.Forms.MenuItem()
        Me.mnuPaste = New System.Windows.Forms.MenuItem()
        Me.mnuEditSep3 = New System.Windows.Forms.MenuItem()
        Me.mnuFind = New System.Windows.Forms.MenuItem()
        Me.mnuFindNext = New System.Windows.Forms.MenuItem()
        Me.mnuFindPrevious = New System.Windows.Forms.MenuItem()
        Me.mnuReplace = New System.Windows.Forms.MenuItem()
        Me.mnuView = New System.Windows.Forms.MenuItem()
        Me.mnuViewBig = New System.Windows.Forms.MenuItem()
        Me.mnuViewSmall = New System.Windows.Forms.MenuItem()
        Me.mnuViewDetails = New System.Windows.Forms.MenuItem()
        Me.mnuViewSep1 = New System.Windows.Forms.MenuItem()
        Me.mnuRefresh = New System.Windows.Forms.MenuItem()
        Me.mnuHelp = New System.Windows.Forms.MenuItem()
        Me.mnuVersion = New System.Windows.Forms.MenuItem()
        Me.sbrStatus = New System.Windows.Forms.StatusBar()
        Me.sbpMessage = New System.Windows.Forms.StatusBarPanel()
        Me.sbpProgress = New System.Windows.Forms.StatusBarPanel()
        Me.sbpPort = New System.Windows.Forms.StatusBarPanel()
        Me.sbpDriver = New System.Windows.Forms.StatusBarPanel()
        Me.UData1 = New UData()
        CType(Me.sbpMessage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpProgress, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpDriver, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuEdit, Me.mnuView, Me.mnuHelp})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuConfiguration, Me.mnuPort, Me.mnuComEnabled, Me.mnuFileSep1, Me.mnuPrintPreview, Me.mnuPageSetup, Me.mnuFileSep2, Me.mnuFtp, Me.mnuXMLs, Me.mnuFileSep3, Me.mnuExit})
        Me.mnuFile.Text = "&File"
        Me.mnuConfiguration.Index = 0
        Me.mnuConfiguration.Text = "&Configuration..."
        Me.mnuPort.Index = 1
        Me.mnuPort.Text = "&Port settings..."
        Me.mnuComEnabled.Index = 2
        Me.mnuComEnabled.Text = "Scale &communication"
        Me.mnuFileSep1.Index = 3
        Me.mnuFileSep1.Text = "-"
        Me.mnuPrintPreview.Index = 4
        Me.mnuPrintPreview.Text = "Print pre&view"
        Me.mnuPageSetup.Index = 5
        Me.mnuPageSetup.Text = "Page set&up..."
        Me.mnuFileSep2.Index = 6
        Me.mnuFileSep2.Text = "-"
        Me.mnuFtp.Index = 7
        Me.mnuFtp.Text = "&Download setups (FTP)..."
        Me.mnuXMLs.Index = 8
        Me.mnuXMLs.Text = "&XML files..."
        Me.mnuFileSep3.Index = 9
        Me.mnuFileSep3.Text = "-"
        Me.mnuExit.Index = 10
        Me.mnuExit.Text = "E&xit"
        '
        'mnuEdit
        '
        Me.mnuEdit.Index = 1
        Me.mnuEdit.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuNew, Me.mnuEditItem, Me.mnuDelete, Me.mnuSave, Me.mnuEditSep1, Me.mnuUndo, Me.mnuRedo, Me.mnuEditSep2, Me.mnuCut, Me.mnuCopy, Me.mnuPaste, Me.mnuEditSep3, Me.mnuFind, Me.mnuFindNext, Me.mnuFindPrevious, Me.mnuReplace})
        Me.mnuEdit.Text = "&Edit"
        Me.mnuNew.Index = 0
        Me.mnuNew.Shortcut = System.Windows.Forms.Shortcut.CtrlN
        Me.mnuNew.Text = "&New"
        Me.mnuEditItem.Index = 1
        Me.mnuEditItem.Text = "&Edit"
        Me.mnuDelete.Index = 2
        Me.mnuDelete.Text = "&Delete"
        Me.mnuSave.Index = 3
        Me.mnuSave.Shortcut = System.Windows.Forms.Shortcut.CtrlS
        Me.mnuSave.Text = "&Save"
        Me.mnuEditSep1.Index = 4
        Me.mnuEditSep1.Text = "-"
        Me.mnuUndo.Enabled = False
        Me.mnuUndo.Index = 5
        Me.mnuUndo.Text = "&Undo"
        Me.mnuRedo.Enabled = False
        Me.mnuRedo.Index = 6
        Me.mnuRedo.Text = "&Redo"
        Me.mnuEditSep2.Index = 7
        Me.mnuEditSep2.Text = "-"
        Me.mnuCut.Index = 8
        Me.mnuCut.Text = "Cu&t"
        Me.mnuCopy.Index = 9
        Me.mnuCopy.Text = "&Copy"
        Me.mnuPaste.Index = 10
        Me.mnuPaste.Text = "&Paste"
        Me.mnuEditSep3.Index = 11
        Me.mnuEditSep3.Text = "-"
        Me.mnuFind.Index = 12
        Me.mnuFind.Shortcut = System.Windows.Forms.Shortcut.CtrlF
        Me.mnuFind.Text = "&Find..."
        Me.mnuFindNext.Index = 13
        Me.mnuFindNext.Shortcut = System.Windows.Forms.Shortcut.F3
        Me.mnuFindNext.Text = "Find ne&xt"
        Me.mnuFindPrevious.Index = 14
        Me.mnuFindPrevious.Shortcut = System.Windows.Forms.Shortcut.ShiftF3
        Me.mnuFindPrevious.Text = "Find pre&vious"
        Me.mnuReplace.Index = 15
        Me.mnuReplace.Text = "R&eplace..."
        '
        'mnuView
        '
        Me.mnuView.Index = 2
        Me.mnuView.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuViewBig, Me.mnuViewSmall, Me.mnuViewDetails, Me.mnuViewSep1, Me.mnuRefresh})
        Me.mnuView.Text = "&View"
        Me.mnuViewBig.Index = 0
        Me.mnuViewBig.RadioCheck = True
        Me.mnuViewBig.Text = "&Icons"
        Me.mnuViewSmall.Index = 1
        Me.mnuViewSmall.RadioCheck = True
        Me.mnuViewSmall.Text = "&Small icons"
        Me.mnuViewDetails.Index = 2
        Me.mnuViewDetails.RadioCheck = True
        Me.mnuViewDetails.Text = "&Details"
        Me.mnuViewSep1.Index = 3
        Me.mnuViewSep1.Text = "-"
        Me.mnuRefresh.Index = 4
        Me.mnuRefresh.Shortcut = System.Windows.Forms.Shortcut.F5
        Me.mnuRefresh.Text = "&Refresh"
        '
        'mnuHelp
        '
        Me.mnuHelp.Index = 3
        Me.mnuHelp.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuVersion})
        Me.mnuHelp.Text = "&?"
        Me.mnuVersion.Index = 0
        Me.mnuVersion.Text = "&Version..."
        '
        'sbrStatus
        '
        Me.sbrStatus.Location = New System.Drawing.Point(0, 539)
        Me.sbrStatus.Name = "sbrStatus"
        Me.sbrStatus.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.sbpMessage, Me.sbpProgress, Me.sbpPort, Me.sbpDriver})
        Me.sbrStatus.ShowPanels = True
        Me.sbrStatus.Size = New System.Drawing.Size(792, 22)
        Me.sbrStatus.TabIndex = 1
        Me.sbpMessage.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.sbpMessage.Name = "sbpMessage"
        Me.sbpProgress.Name = "sbpProgress"
        Me.sbpProgress.Width = 80
        Me.sbpPort.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Contents
        Me.sbpPort.Name = "sbpPort"
        Me.sbpDriver.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Contents
        Me.sbpDriver.Name = "sbpDriver"
        '
        'UData1
        '
        Me.UData1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UData1.Location = New System.Drawing.Point(0, 0)
        Me.UData1.Name = "UData1"
        Me.UData1.Size = New System.Drawing.Size(792, 539)
        Me.UData1.TabIndex = 0
        '
        'FMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(792, 561)
        Me.Controls.Add(Me.UData1)
        Me.Controls.Add(Me.sbrStatus)
        Me.Menu = Me.MainMenu1
        Me.Name = "FMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "BelmeTix"
        CType(Me.sbpMessage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpProgress, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpDriver, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
