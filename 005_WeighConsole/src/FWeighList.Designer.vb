<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FWeighList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.dgwWeighList = New System.Windows.Forms.DataGridView()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.pgbBar = New System.Windows.Forms.ProgressBar()
        Me.btnGet = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.dlgSave = New System.Windows.Forms.SaveFileDialog()
        Me.tmrRead = New System.Windows.Forms.Timer(Me.components)
        Me.lblRec = New System.Windows.Forms.Label()
        CType(Me.dgwWeighList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgwWeighList
        '
        Me.dgwWeighList.AllowUserToAddRows = False
        Me.dgwWeighList.AllowUserToDeleteRows = False
        Me.dgwWeighList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgwWeighList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgwWeighList.Location = New System.Drawing.Point(12, 12)
        Me.dgwWeighList.MultiSelect = False
        Me.dgwWeighList.Name = "dgwWeighList"
        Me.dgwWeighList.ReadOnly = True
        Me.dgwWeighList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgwWeighList.Size = New System.Drawing.Size(618, 348)
        Me.dgwWeighList.TabIndex = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 386)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(618, 8)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(536, 405)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(94, 30)
        Me.btnClose.TabIndex = 2
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'pgbBar
        '
        Me.pgbBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pgbBar.Location = New System.Drawing.Point(12, 366)
        Me.pgbBar.Name = "pgbBar"
        Me.pgbBar.Size = New System.Drawing.Size(414, 14)
        Me.pgbBar.Step = 1
        Me.pgbBar.TabIndex = 3
        Me.pgbBar.Visible = False
        '
        'btnGet
        '
        Me.btnGet.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnGet.Location = New System.Drawing.Point(12, 405)
        Me.btnGet.Name = "btnGet"
        Me.btnGet.Size = New System.Drawing.Size(94, 30)
        Me.btnGet.TabIndex = 4
        Me.btnGet.Text = "Get List"
        Me.btnGet.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDelete.Location = New System.Drawing.Point(112, 405)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(94, 30)
        Me.btnDelete.TabIndex = 5
        Me.btnDelete.Text = "Delete List"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(212, 405)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(94, 30)
        Me.btnSave.TabIndex = 6
        Me.btnSave.Text = "Save List"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'dlgSave
        '
        Me.dlgSave.Filter = "CSV file (*.csv)|*.csv|Excel file (*.xls)|*.xls"
        '
        'tmrRead
        '
        '
        'lblRec
        '
        Me.lblRec.AutoSize = True
        Me.lblRec.Location = New System.Drawing.Point(432, 367)
        Me.lblRec.Name = "lblRec"
        Me.lblRec.Size = New System.Drawing.Size(39, 13)
        Me.lblRec.TabIndex = 7
        Me.lblRec.Text = "Label1"
        Me.lblRec.Visible = False
        '
        'FWeighList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(649, 445)
        Me.Controls.Add(Me.lblRec)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnGet)
        Me.Controls.Add(Me.pgbBar)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.dgwWeighList)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "FWeighList"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Weigh List"
        CType(Me.dgwWeighList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgwWeighList As System.Windows.Forms.DataGridView
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents pgbBar As System.Windows.Forms.ProgressBar
    Friend WithEvents btnGet As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents dlgSave As System.Windows.Forms.SaveFileDialog
    Friend WithEvents tmrRead As System.Windows.Forms.Timer
    Friend WithEvents lblRec As System.Windows.Forms.Label
End Class
