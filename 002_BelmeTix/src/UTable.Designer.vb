Partial Class UTable

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents Tab As System.Windows.Forms.TabControl
    Friend WithEvents tbpAscii As System.Windows.Forms.TabPage
    Friend WithEvents tbpMacros As System.Windows.Forms.TabPage
    Friend WithEvents tbpSpecMacros As System.Windows.Forms.TabPage
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Tab = New System.Windows.Forms.TabControl
        Me.tbpMacros = New System.Windows.Forms.TabPage
        Me.tbpAscii = New System.Windows.Forms.TabPage
        Me.tbpSpecMacros = New System.Windows.Forms.TabPage
        Me.lstPreview = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.Tab.SuspendLayout()
        Me.SuspendLayout()
        '
        'Tab
        '
        Me.Tab.Controls.Add(Me.tbpMacros)
        Me.Tab.Controls.Add(Me.tbpAscii)
        Me.Tab.Controls.Add(Me.tbpSpecMacros)
        Me.Tab.Location = New System.Drawing.Point(8, 8)
        Me.Tab.Name = "Tab"
        Me.Tab.SelectedIndex = 0
        Me.Tab.Size = New System.Drawing.Size(656, 296)
        Me.Tab.TabIndex = 0
        '
        'tbpMacros
        '
        Me.tbpMacros.Location = New System.Drawing.Point(4, 22)
        Me.tbpMacros.Name = "tbpMacros"
        Me.tbpMacros.Size = New System.Drawing.Size(648, 270)
        Me.tbpMacros.TabIndex = 1
        Me.tbpMacros.Text = "Macros"
        Me.tbpMacros.UseVisualStyleBackColor = True
        '
        'tbpAscii
        '
        Me.tbpAscii.Location = New System.Drawing.Point(4, 22)
        Me.tbpAscii.Name = "tbpAscii"
        Me.tbpAscii.Size = New System.Drawing.Size(648, 270)
        Me.tbpAscii.TabIndex = 0
        Me.tbpAscii.Text = "ASCII"
        Me.tbpAscii.UseVisualStyleBackColor = True
        '
        'tbpSpecMacros
        '
        Me.tbpSpecMacros.Location = New System.Drawing.Point(4, 22)
        Me.tbpSpecMacros.Name = "tbpSpecMacros"
        Me.tbpSpecMacros.Size = New System.Drawing.Size(648, 270)
        Me.tbpSpecMacros.TabIndex = 2
        Me.tbpSpecMacros.Text = "Special Macros"
        Me.tbpSpecMacros.UseVisualStyleBackColor = True
        '
        'lstPreview
        '
        Me.lstPreview.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4})
        Me.lstPreview.Font = New System.Drawing.Font("Arial Unicode MS", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstPreview.FullRowSelect = True
        Me.lstPreview.Location = New System.Drawing.Point(16, 32)
        Me.lstPreview.Name = "lstPreview"
        Me.lstPreview.Size = New System.Drawing.Size(640, 264)
        Me.lstPreview.TabIndex = 1
        Me.lstPreview.UseCompatibleStateImageBehavior = False
        Me.lstPreview.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Code"
        Me.ColumnHeader1.Width = 100
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Name"
        Me.ColumnHeader2.Width = 251
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Preview"
        Me.ColumnHeader3.Width = 280
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Value"
        Me.ColumnHeader4.Width = 0
        '
        'UTable
        '
        Me.Controls.Add(Me.lstPreview)
        Me.Controls.Add(Me.Tab)
        Me.Name = "UTable"
        Me.Size = New System.Drawing.Size(672, 312)
        Me.Tab.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstPreview As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader

End Class
