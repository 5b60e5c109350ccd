<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FMultiSelect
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
        Me.lstElements = New System.Windows.Forms.ListView
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(8, 192)
        Me.grpSeparator.Size = New System.Drawing.Size(362, 8)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(210, 208)
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(290, 208)
        '
        'lstElements
        '
        Me.lstElements.FullRowSelect = True
        Me.lstElements.Location = New System.Drawing.Point(8, 11)
        Me.lstElements.Name = "lstElements"
        Me.lstElements.Size = New System.Drawing.Size(362, 175)
        Me.lstElements.TabIndex = 3
        Me.lstElements.UseCompatibleStateImageBehavior = False
        Me.lstElements.View = System.Windows.Forms.View.Details
        '
        'FMultiSelect
        '
        Me.ClientSize = New System.Drawing.Size(374, 237)
        Me.Controls.Add(Me.lstElements)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FMultiSelect"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Controls.SetChildIndex(Me.lstElements, 0)
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstElements As System.Windows.Forms.ListView
End Class
