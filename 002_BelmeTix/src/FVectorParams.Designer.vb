<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FVectorParams
    Inherits Dallaza.FormSimpleDialog

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblPrinter = New System.Windows.Forms.Label()
        Me.lblCharset = New System.Windows.Forms.Label()
        Me.lblTerm = New System.Windows.Forms.Label()
        Me.chkRaw = New System.Windows.Forms.CheckBox()
        Me.cboPrinter = New System.Windows.Forms.ComboBox()
        Me.cboLanguage = New System.Windows.Forms.ComboBox()
        Me.cboTerminator = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(8, 173)
        Me.grpSeparator.Size = New System.Drawing.Size(362, 8)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(210, 189)
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(290, 189)
        '
        'lblPrinter
        '
        Me.lblPrinter.AutoSize = True
        Me.lblPrinter.Location = New System.Drawing.Point(17, 19)
        Me.lblPrinter.Name = "lblPrinter"
        Me.lblPrinter.Size = New System.Drawing.Size(37, 13)
        Me.lblPrinter.TabIndex = 3
        Me.lblPrinter.Text = "Printer"
        '
        'lblCharset
        '
        Me.lblCharset.AutoSize = True
        Me.lblCharset.Location = New System.Drawing.Point(17, 60)
        Me.lblCharset.Name = "lblCharset"
        Me.lblCharset.Size = New System.Drawing.Size(70, 13)
        Me.lblCharset.TabIndex = 4
        Me.lblCharset.Text = "Character set"
        '
        'lblTerm
        '
        Me.lblTerm.AutoSize = True
        Me.lblTerm.Location = New System.Drawing.Point(17, 101)
        Me.lblTerm.Name = "lblTerm"
        Me.lblTerm.Size = New System.Drawing.Size(97, 13)
        Me.lblTerm.TabIndex = 5
        Me.lblTerm.Text = "New line terminator"
        '
        'chkRaw
        '
        Me.chkRaw.AutoSize = True
        Me.chkRaw.Location = New System.Drawing.Point(20, 142)
        Me.chkRaw.Name = "chkRaw"
        Me.chkRaw.Size = New System.Drawing.Size(168, 17)
        Me.chkRaw.TabIndex = 6
        Me.chkRaw.Text = "No variable data management"
        Me.chkRaw.UseVisualStyleBackColor = True
        '
        'cboPrinter
        '
        Me.cboPrinter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPrinter.FormattingEnabled = True
        Me.cboPrinter.Location = New System.Drawing.Point(133, 16)
        Me.cboPrinter.Name = "cboPrinter"
        Me.cboPrinter.Size = New System.Drawing.Size(232, 21)
        Me.cboPrinter.TabIndex = 7
        '
        'cboLanguage
        '
        Me.cboLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLanguage.FormattingEnabled = True
        Me.cboLanguage.Location = New System.Drawing.Point(133, 57)
        Me.cboLanguage.Name = "cboLanguage"
        Me.cboLanguage.Size = New System.Drawing.Size(232, 21)
        Me.cboLanguage.TabIndex = 8
        '
        'cboTerminator
        '
        Me.cboTerminator.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTerminator.FormattingEnabled = True
        Me.cboTerminator.Location = New System.Drawing.Point(133, 98)
        Me.cboTerminator.Name = "cboTerminator"
        Me.cboTerminator.Size = New System.Drawing.Size(232, 21)
        Me.cboTerminator.TabIndex = 9
        '
        'FVectorParams
        '
        Me.ClientSize = New System.Drawing.Size(374, 218)
        Me.Controls.Add(Me.cboTerminator)
        Me.Controls.Add(Me.cboLanguage)
        Me.Controls.Add(Me.cboPrinter)
        Me.Controls.Add(Me.chkRaw)
        Me.Controls.Add(Me.lblTerm)
        Me.Controls.Add(Me.lblCharset)
        Me.Controls.Add(Me.lblPrinter)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpButton = False
        Me.Name = "FVectorParams"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Controls.SetChildIndex(Me.lblPrinter, 0)
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.Controls.SetChildIndex(Me.lblCharset, 0)
        Me.Controls.SetChildIndex(Me.lblTerm, 0)
        Me.Controls.SetChildIndex(Me.chkRaw, 0)
        Me.Controls.SetChildIndex(Me.cboPrinter, 0)
        Me.Controls.SetChildIndex(Me.cboLanguage, 0)
        Me.Controls.SetChildIndex(Me.cboTerminator, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblPrinter As System.Windows.Forms.Label
    Friend WithEvents lblCharset As System.Windows.Forms.Label
    Friend WithEvents lblTerm As System.Windows.Forms.Label
    Friend WithEvents chkRaw As System.Windows.Forms.CheckBox
    Friend WithEvents cboPrinter As System.Windows.Forms.ComboBox
    Friend WithEvents cboLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents cboTerminator As System.Windows.Forms.ComboBox

End Class
