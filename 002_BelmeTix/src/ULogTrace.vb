''' <summary>
''' The communication log: a read-only text box that shows what CommTraceListener writes. Text may
''' be set from the listener's worker thread; it is shown on the control's own thread.
''' </summary>
Public Class ULogTrace
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents txtLog As TextBox

    Public Sub New()
        MyBase.New()
        txtLog = New TextBox
        txtLog.Multiline = True
        txtLog.ReadOnly = True
        txtLog.ScrollBars = ScrollBars.Both
        txtLog.WordWrap = False
        txtLog.BackColor = Color.White
        txtLog.Font = New Font(FontFamily.GenericMonospace, 9)
        txtLog.Dock = DockStyle.Fill
        Me.Controls.Add(txtLog)
        Me.Name = "ULogTrace"
        Me.Size = New Size(400, 200)
    End Sub

    Public Overrides Property Text() As String
        Get
            If Me.InvokeRequired Then Return CStr(Me.Invoke(New Func(Of String)(Function() txtLog.Text)))
            Return txtLog.Text
        End Get
        Set(ByVal value As String)
            If Me.InvokeRequired Then
                Me.Invoke(New Action(Of String)(AddressOf ShowText), value)
            Else
                ShowText(value)
            End If
        End Set
    End Property

    Private Sub ShowText(ByVal value As String)
        txtLog.Text = value
        txtLog.SelectionStart = txtLog.TextLength
        txtLog.ScrollToCaret()
    End Sub

    Public Overrides Sub Refresh()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf Refresh))
        Else
            MyBase.Refresh()
        End If
    End Sub

End Class
