''' <summary>
''' Shows a question with up to four answer buttons and reports which one was clicked. The
''' constructor sets the question text and labels each button, hiding any button whose caption is
''' empty. Each click handler stores that button's 1-based number and closes the form, so the caller
''' reads Clicked after the form closes. Clicked stays 0 when the form is closed without a button
''' press. On load, the title bar takes Dallaza.Product.ProductName.
''' </summary>
Public Class FAsk
    ''' <summary>
    ''' 0 means no button was chosen; 1 to 4 match Button1 to Button4.
    ''' </summary>
    Private mClicked As Integer = 0

    Public Sub New(ByVal question As String, ByVal button1 As String, ByVal button2 As String, ByVal button3 As String, ByVal button4 As String)
        MyBase.New()
        InitializeComponent()
        Me.lblAsk.Text = question
        ' VB treats Nothing as equal to "", so a Nothing caption also hides its button.
        If button1 <> "" Then
            Me.Button1.Text = button1
        Else
            Me.Button1.Visible = False
        End If
        If button2 <> "" Then
            Me.Button2.Text = button2
        Else
            Me.Button2.Visible = False
        End If
        If button3 <> "" Then
            Me.Button3.Text = button3
        Else
            Me.Button3.Visible = False
        End If
        If button4 <> "" Then
            Me.Button4.Text = button4
        Else
            Me.Button4.Visible = False
        End If
    End Sub

    Private Sub FAsk_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Dallaza.Product.ProductName
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The number is only stored here; Clicked exposes it once Close returns control to the
        ' caller.
        mClicked = 1
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        mClicked = 2
        Me.Close()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        mClicked = 3
        Me.Close()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        mClicked = 4
        Me.Close()
    End Sub

    Public ReadOnly Property Clicked() As Integer
        Get
            Return mClicked
        End Get
    End Property
End Class
