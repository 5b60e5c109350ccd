<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FCopyScale
    Inherits Dallaza.FormSimpleDialog

    'Form remplaza a Dispose para limpiar la lista de componentes.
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
        Me.lblSN = New System.Windows.Forms.Label()
        Me.txtSN = New System.Windows.Forms.TextBox()
        Me.lblCustomer = New System.Windows.Forms.Label()
        Me.cboCustomers = New System.Windows.Forms.ComboBox()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'grpSeparator
        '
        Me.grpSeparator.Location = New System.Drawing.Point(8, 169)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(166, 185)
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(246, 185)
        '
        'lblSN
        '
        Me.lblSN.Location = New System.Drawing.Point(5, 59)
        Me.lblSN.Name = "lblSN"
        Me.lblSN.Size = New System.Drawing.Size(321, 18)
        Me.lblSN.TabIndex = 3
        Me.lblSN.Text = "Insert new scale's serial number"
        Me.lblSN.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtSN
        '
        Me.txtSN.Location = New System.Drawing.Point(12, 80)
        Me.txtSN.Name = "txtSN"
        Me.txtSN.Size = New System.Drawing.Size(306, 20)
        Me.txtSN.TabIndex = 4
        '
        'lblCustomer
        '
        Me.lblCustomer.Location = New System.Drawing.Point(5, 114)
        Me.lblCustomer.Name = "lblCustomer"
        Me.lblCustomer.Size = New System.Drawing.Size(321, 18)
        Me.lblCustomer.TabIndex = 5
        Me.lblCustomer.Text = "Select new scales's customer"
        Me.lblCustomer.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cboCustomers
        '
        Me.cboCustomers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCustomers.FormattingEnabled = True
        Me.cboCustomers.Location = New System.Drawing.Point(12, 135)
        Me.cboCustomers.Name = "cboCustomers"
        Me.cboCustomers.Size = New System.Drawing.Size(306, 21)
        Me.cboCustomers.TabIndex = 6
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(5, 4)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(321, 18)
        Me.lblDescription.TabIndex = 7
        Me.lblDescription.Text = "Insert new scale's description"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(12, 25)
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(306, 20)
        Me.txtDescription.TabIndex = 8
        '
        'FCopyScale
        '
        Me.ClientSize = New System.Drawing.Size(330, 214)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.cboCustomers)
        Me.Controls.Add(Me.lblCustomer)
        Me.Controls.Add(Me.lblSN)
        Me.Controls.Add(Me.txtSN)
        Me.Name = "FCopyScale"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Copy scale"
        Me.Controls.SetChildIndex(Me.txtSN, 0)
        Me.Controls.SetChildIndex(Me.lblSN, 0)
        Me.Controls.SetChildIndex(Me.grpSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdOk, 0)
        Me.Controls.SetChildIndex(Me.cmdCancel, 0)
        Me.Controls.SetChildIndex(Me.lblCustomer, 0)
        Me.Controls.SetChildIndex(Me.cboCustomers, 0)
        Me.Controls.SetChildIndex(Me.txtDescription, 0)
        Me.Controls.SetChildIndex(Me.lblDescription, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSN As System.Windows.Forms.Label
    Friend WithEvents txtSN As System.Windows.Forms.TextBox
    Friend WithEvents lblCustomer As System.Windows.Forms.Label
    Friend WithEvents cboCustomers As System.Windows.Forms.ComboBox
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
End Class
