<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FSetupElementProperties
    Inherits Dallaza.FormSimpleDialog

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pgdProperties = New System.Windows.Forms.PropertyGrid()
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(8, 381)
        Me.grpSeparator.Size = New System.Drawing.Size(450, 8)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(298, 397)
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(378, 397)
        '
        'pgdProperties
        '
        Me.pgdProperties.Location = New System.Drawing.Point(24, 12)
        Me.pgdProperties.Name = "pgdProperties"
        Me.pgdProperties.Size = New System.Drawing.Size(419, 363)
        Me.pgdProperties.TabIndex = 3
        '
        'FSetupElementProperties
        '
        Me.ClientSize = New System.Drawing.Size(462, 426)
        Me.Controls.Add(Me.pgdProperties)
        Me.Name = "FSetupElementProperties"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Controls.SetChildIndex(Me.pgdProperties, 0)
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pgdProperties As System.Windows.Forms.PropertyGrid
End Class
