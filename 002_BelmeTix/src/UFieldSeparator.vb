''' <summary>
''' The heading of a group of setup fields on a tab: the group name over a line. Position is the
''' group's place in the tab ("" when the file gives none), which FSetup sorts the groups by.
''' FSetup finds the separators among the tab's controls by the name "UFieldSeparator".
''' </summary>
Public Class UFieldSeparator
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents Label1 As Label
    Private m_Position As String
    Private m_Element As SetupElement

    Public Sub New(ByVal category As String, ByVal position As String, ByVal width As Integer, ByVal align As SetupElement.TextAlign)
        MyBase.New()
        Label1 = New Label
        Me.SuspendLayout()
        Label1.Dock = DockStyle.Top
        Label1.Height = 20
        Label1.Font = New Font(Label1.Font, FontStyle.Bold)
        Label1.Text = category
        Select Case align
            Case SetupElement.TextAlign.ALIGN_CENTER
                Label1.TextAlign = ContentAlignment.BottomCenter
            Case SetupElement.TextAlign.ALIGN_RIGHT
                Label1.TextAlign = ContentAlignment.BottomRight
            Case Else
                Label1.TextAlign = ContentAlignment.BottomLeft
        End Select
        Me.Controls.Add(Label1)
        Me.Name = "UFieldSeparator"
        Me.Height = 22
        If width > 0 Then Me.Width = width Else Me.Width = 420
        Me.ResumeLayout(False)
        m_Position = position
    End Sub

    Public ReadOnly Property Position() As String
        Get
            Return m_Position
        End Get
    End Property

    ''' <summary>
    ''' The first element of the group; its CatRow adds empty rows before the group.
    ''' </summary>
    Public Property Element() As SetupElement
        Get
            Return m_Element
        End Get
        Set(ByVal value As SetupElement)
            m_Element = value
        End Set
    End Property

    Private Sub UFieldSeparator_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        e.Graphics.DrawLine(SystemPens.ControlDark, 0, Me.Height - 1, Me.Width, Me.Height - 1)
    End Sub

End Class
