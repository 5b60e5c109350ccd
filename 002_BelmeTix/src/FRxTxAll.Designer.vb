<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FRxTxAll
    Inherits Dallaza.FormSimpleDialog

    'Windows Form Designer generated code

    'The component area is created using the form designer.
    Private components As System.ComponentModel.IContainer

    'Must be modified with the designer.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If (Not (components) Is Nothing) Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Must be modified with the designer.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lstItems = New System.Windows.Forms.ListView()
        Me.colIndex = New System.Windows.Forms.ColumnHeader()
        Me.colName = New System.Windows.Forms.ColumnHeader()
        Me.colNotes = New System.Windows.Forms.ColumnHeader()
        Me.pgbProgress = New System.Windows.Forms.ProgressBar()
        Me.tmrRxAll = New System.Windows.Forms.Timer(Me.components)
        Me.lblState = New System.Windows.Forms.Label()
        Me.btnEdit = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(8, 368)
        Me.grpSeparator.Size = New System.Drawing.Size(710, 8)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(558, 384)
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(638, 384)
        '
        'lstItems
        '
        Me.lstItems.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstItems.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colIndex, Me.colName, Me.colNotes})
        Me.lstItems.FullRowSelect = True
        Me.lstItems.Location = New System.Drawing.Point(12, 10)
        Me.lstItems.Name = "lstItems"
        Me.lstItems.Size = New System.Drawing.Size(700, 337)
        Me.lstItems.TabIndex = 3
        Me.lstItems.UseCompatibleStateImageBehavior = False
        Me.lstItems.View = System.Windows.Forms.View.Details
        '
        'colIndex
        '
        Me.colIndex.Text = "Index"
        Me.colIndex.Width = 100
        '
        'colName
        '
        Me.colName.Text = "Name"
        Me.colName.Width = 265
        '
        'colNotes
        '
        Me.colNotes.Text = "Notes"
        Me.colNotes.Width = 227
        '
        'pgbProgress
        '
        Me.pgbProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pgbProgress.Location = New System.Drawing.Point(257, 353)
        Me.pgbProgress.Name = "pgbProgress"
        Me.pgbProgress.Size = New System.Drawing.Size(455, 15)
        Me.pgbProgress.TabIndex = 4
        Me.pgbProgress.Visible = False
        '
        'tmrRxAll
        '
        Me.tmrRxAll.Interval = 1000
        '
        'lblState
        '
        Me.lblState.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblState.Location = New System.Drawing.Point(12, 354)
        Me.lblState.Name = "lblState"
        Me.lblState.Size = New System.Drawing.Size(239, 13)
        Me.lblState.TabIndex = 5
        Me.lblState.Text = "Receiving print format 1..."
        Me.lblState.Visible = False
        '
        'btnEdit
        '
        Me.btnEdit.Location = New System.Drawing.Point(15, 384)
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.Size = New System.Drawing.Size(75, 23)
        Me.btnEdit.TabIndex = 6
        Me.btnEdit.Text = "Edit"
        Me.btnEdit.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(96, 384)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(75, 23)
        Me.btnDelete.TabIndex = 7
        Me.btnDelete.Text = "Delete"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'FRxTxAll
        '
        Me.ClientSize = New System.Drawing.Size(722, 413)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.lstItems)
        Me.Controls.Add(Me.pgbProgress)
        Me.Controls.Add(Me.lblState)
        Me.Controls.Add(Me.btnEdit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FRxTxAll"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Controls.SetChildIndex(Me.btnEdit, 0)
        Me.Controls.SetChildIndex(Me.lblState, 0)
        Me.Controls.SetChildIndex(Me.pgbProgress, 0)
        Me.Controls.SetChildIndex(Me.lstItems, 0)
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.Controls.SetChildIndex(Me.btnDelete, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstItems As System.Windows.Forms.ListView
    Friend WithEvents colIndex As System.Windows.Forms.ColumnHeader
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colNotes As System.Windows.Forms.ColumnHeader
    Friend WithEvents pgbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents tmrRxAll As System.Windows.Forms.Timer
    Friend WithEvents lblState As System.Windows.Forms.Label
    Friend WithEvents btnEdit As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
End Class
