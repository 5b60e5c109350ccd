Imports System.ComponentModel

Partial Class FFtp
  Inherits Dallaza.FormSimpleDialog

#Region " Windows Form Designer generated code "

  'Form overrides dispose to clean up the component list.
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FFtp))
    Me.lblWait = New System.Windows.Forms.Label()
    Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
    Me.lvwFiles = New System.Windows.Forms.ListView()
    Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
    Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
    Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
    Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
    Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
    Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
    Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
    Me.SuspendLayout()
    '
    'grpSeparator
    '
    Me.grpSeparator.Location = New System.Drawing.Point(8, 240)
    Me.grpSeparator.Name = "grpSeparator"
    Me.grpSeparator.Size = New System.Drawing.Size(544, 8)
    '
    'cmdCancel
    '
    Me.cmdCancel.Location = New System.Drawing.Point(472, 256)
    Me.cmdCancel.Name = "cmdCancel"
    '
    'cmdOk
    '
    Me.cmdOk.Location = New System.Drawing.Point(392, 256)
    Me.cmdOk.Name = "cmdOk"
    '
    'lblWait
    '
    Me.lblWait.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.lblWait.Location = New System.Drawing.Point(8, 264)
    Me.lblWait.Name = "lblWait"
    Me.lblWait.Size = New System.Drawing.Size(256, 16)
    Me.lblWait.TabIndex = 7
    Me.lblWait.Text = "Please wait..."
    '
    'ProgressBar1
    '
    Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.ProgressBar1.Location = New System.Drawing.Point(8, 264)
    Me.ProgressBar1.Name = "ProgressBar1"
    Me.ProgressBar1.Size = New System.Drawing.Size(376, 16)
    Me.ProgressBar1.TabIndex = 8
    Me.ProgressBar1.Visible = False
    '
    'lvwFiles
    '
    Me.lvwFiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lvwFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4})
    Me.lvwFiles.FullRowSelect = True
    Me.lvwFiles.HideSelection = False
    Me.lvwFiles.Location = New System.Drawing.Point(8, 8)
    Me.lvwFiles.Name = "lvwFiles"
    Me.lvwFiles.Size = New System.Drawing.Size(542, 224)
    Me.lvwFiles.Sorting = System.Windows.Forms.SortOrder.Ascending
    Me.lvwFiles.TabIndex = 9
    Me.lvwFiles.View = System.Windows.Forms.View.Details
    '
    'ColumnHeader1
    '
    Me.ColumnHeader1.Text = "Name"
    Me.ColumnHeader1.Width = 240
    '
    'ColumnHeader2
    '
    Me.ColumnHeader2.Text = "Size"
    Me.ColumnHeader2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    Me.ColumnHeader2.Width = 75
    '
    'ColumnHeader3
    '
    Me.ColumnHeader3.Text = "Date"
    Me.ColumnHeader3.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    Me.ColumnHeader3.Width = 75
    '
    'ColumnHeader4
    '
    Me.ColumnHeader4.Text = "Size in byte"
    Me.ColumnHeader4.Width = 0
    '
    'ImageList1
    '
    Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
    Me.ImageList1.ImageSize = New System.Drawing.Size(32, 32)
    Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
    '
    'ImageList2
    '
    Me.ImageList2.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
    Me.ImageList2.ImageSize = New System.Drawing.Size(16, 16)
    Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.ImageList2.TransparentColor = System.Drawing.Color.Transparent
    '
    'Timer1
    '
    Me.Timer1.Interval = 500
    '
    'FFtp
    '
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.ClientSize = New System.Drawing.Size(554, 287)
    Me.Controls.Add(Me.lblWait)
    Me.Controls.Add(Me.lvwFiles)
    Me.Controls.Add(Me.ProgressBar1)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.Name = "FFtp"
    Me.ResourceFile = "belmetix.resources"
    Me.ResourceName = "IconFtp"
    Me.Text = "Web Update"
    Me.Controls.SetChildIndex(Me.grpSeparator, 0)
    Me.Controls.SetChildIndex(Me.cmdOk, 0)
    Me.Controls.SetChildIndex(Me.cmdCancel, 0)
    Me.Controls.SetChildIndex(Me.ProgressBar1, 0)
    Me.Controls.SetChildIndex(Me.lvwFiles, 0)
    Me.Controls.SetChildIndex(Me.lblWait, 0)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents lblWait As System.Windows.Forms.Label
  Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
  Friend WithEvents lvwFiles As System.Windows.Forms.ListView
  Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
  Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
  Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
  Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
  Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
  Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
  Friend WithEvents Timer1 As System.Windows.Forms.Timer

#End Region

End Class
