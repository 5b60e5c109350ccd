''' <summary>
''' Custom message box showing a caption, a message, an icon and up to three buttons, reporting
''' which button ended it. The constructor only stores its arguments, and Load applies them once the
''' form is shown. The icon is copied into a bitmap sized to the picture box, and each button
''' appears only when its text is not empty. A click stores 1, 2 or 3 in the shared pressed-button
''' field and closes the form. Before any click that field holds the default passed in, so
''' PressedButton returns that default when the form is closed another way.
''' </summary>
Public Class FMessageBox
    Dim mMessage As String
    Dim mCaption As String
    Dim mIcon As Icon
    Dim mButton1Text As String
    Dim mButton2Text As String
    Dim mButton3Text As String
    Dim mButtonPressed As Integer
    Public Sub New(ByVal msg As String, ByVal caption As String, ByVal icon As Icon, _
                   ByVal txt1 As String, ByVal txt2 As String, ByVal txt3 As String, _
                   ByVal defbutton As Integer)
        MyBase.New()
        InitializeComponent()
        mMessage = msg
        mCaption = caption
        mIcon = icon
        mButton1Text = txt1
        mButton2Text = txt2
        mButton3Text = txt3
        ' Pre-loading the default makes it the result when no button is clicked.
        mButtonPressed = defbutton
    End Sub
    Public ReadOnly Property PressedButton() As Integer
        Get
            Return Me.mButtonPressed
        End Get
    End Property

    Private Sub FMessageBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Me.mCaption
        Me.lblMessage.Text = Me.mMessage
        'Convert the icon to bitmap
        Dim bmp As New Bitmap(Me.picIcon.Width, Me.picIcon.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            Using iconBmp As Bitmap = Me.mIcon.ToBitmap
                g.DrawImage(iconBmp, New Point(0, 0))
            End Using
        End Using
        Me.picIcon.Image = bmp
        ' Nothing compares equal to "" in VB, so a missing text hides its button as well.
        If Me.mButton1Text <> "" Then
            Me.btn1.Visible = True
            Me.btn1.Text = Me.mButton1Text
        Else
            Me.btn1.Visible = False
        End If
        If Me.mButton2Text <> "" Then
            Me.btn2.Visible = True
            Me.btn2.Text = Me.mButton2Text
        Else
            Me.btn2.Visible = False
        End If
        If Me.mButton3Text <> "" Then
            Me.btn3.Visible = True
            Me.btn3.Text = Me.mButton3Text
        Else
            Me.btn3.Visible = False
        End If
    End Sub

    Private Sub btn1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn1.Click
        Me.mButtonPressed = 1
        Me.Close()
    End Sub
    Private Sub btn2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn2.Click
        Me.mButtonPressed = 2
        Me.Close()
    End Sub
    Private Sub btn3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn3.Click
        Me.mButtonPressed = 3
        Me.Close()
    End Sub
End Class
