''' <summary>
''' The communication log window that Rs232.ShowLog opens: every text that Rs232 logs is appended.
''' </summary>
Public Class FLog
    Inherits Form
    Private WithEvents txtLog As New TextBox

    Public Sub New()
        Me.Text = "Log"
        Me.Size = New Size(600, 400)
        txtLog.Multiline = True
        txtLog.ReadOnly = True
        txtLog.ScrollBars = ScrollBars.Both
        txtLog.WordWrap = False
        txtLog.Dock = DockStyle.Fill
        txtLog.Font = New Font(FontFamily.GenericMonospace, 9)
        Me.Controls.Add(txtLog)
    End Sub

    ''' <summary>
    ''' Callable from any thread; the text is added on the window's own thread.
    ''' </summary>
    Public Sub AddLog(ByVal value As String)
        If Me.IsDisposed Then Return
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf AddLog), value)
            Return
        End If
        txtLog.AppendText(value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf))
    End Sub
End Class
