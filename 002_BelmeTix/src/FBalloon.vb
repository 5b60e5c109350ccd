''' <summary>
''' Draws a pale yellow speech balloon with a downward arrow whose tip lands on a given screen
''' point, showing a message and one button that closes it. The constructor only stores the message,
''' the button text and the target point. Load sets the texts, lays out the label and button, sizes
''' the form around them and moves the form so the arrow tip sits on the point. Paint then builds
''' the outline from those control positions, so it depends on Load's layout. Setting
''' TransparencyKey to the back colour leaves only the filled balloon visible.
''' </summary>
Public Class FBalloon
    Dim mMessage As String
    Dim mOkText As String
    Private mLocX As Integer
    Private mlocY As Integer

    ''' <summary>
    ''' Side length of the square each rounded corner arc is drawn in, which is also the margin
    ''' around the label.
    ''' </summary>
    Private Const ARCSIZE As Integer = 20
    Private Const ARROW_RIGHT As Integer = 5
    Private Const ARROW_WIDTH As Integer = 10
    Private Const ARROW_LENGTH As Integer = 20

    Public Sub New(ByVal msg As String, ByVal ok_text As String, ByVal xloc As Integer, ByVal yloc As Integer)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mMessage = msg
        mOkText = ok_text
        mLocX = xloc
        mlocY = yloc
    End Sub

    Private Sub FBalloon_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim grap As Graphics = e.Graphics

        Dim gPath As New Drawing2D.GraphicsPath()

        ' The outline starts at the label's left edge, y = 2, and runs clockwise. With the label
        ' at Left 21 and width 200, the top edge spans x 21 to 221.
        Dim RightButtonTop As Point = New Point(lblCom.Location.X, 2)
        Dim LeftButtonTop As Point = New Point(lblCom.Location.X + lblCom.Size.Width, 2)
        ' Continuing that example, the right side sits at x = 241, just inside a form width of
        ' 242.
        Dim ArcRightButtonTop As Point = New Point(LeftButtonTop.X + ARCSIZE, LeftButtonTop.Y + ARCSIZE)
        Dim ArcRightButtomTop As Point = New Point(ArcRightButtonTop.X, btnOk.Location.Y + btnOk.Height)
        Dim ArcRightButtonBottom As Point = New Point(ArcRightButtomTop.X - ARCSIZE, ArcRightButtomTop.Y + ARCSIZE)
        Dim RightArrowCrossbase As Point = New Point(RightButtonTop.X, ArcRightButtonBottom.Y)
        ' The arrow's down-stroke starts ARROW_RIGHT left of the bottom-right arc's end. In the
        ' example that is x = 216, which equals lblCom.Left + lblCom.Width - ARROW_RIGHT, the tip
        ' Load places on the target X.
        Dim RightArrowUpper As Point = New Point(ArcRightButtonBottom.X - ARROW_RIGHT, ArcRightButtonBottom.Y)
        Dim RightArrowBottom As Point = New Point(RightArrowUpper.X, RightArrowUpper.Y + ARROW_LENGTH)
        Dim RightArrowRight As Point = New Point(RightArrowUpper.X - ARROW_WIDTH, RightArrowUpper.Y)
        ' The left side sits ARCSIZE left of the label, at x = 1 in the example.
        Dim ArcLeftButtonBottom As Point = New Point(RightArrowCrossbase.X - ARCSIZE, RightArrowCrossbase.Y - ARCSIZE)
        Dim ArcLeftButtomTop As Point = New Point(ArcLeftButtonBottom.X, ArcRightButtonTop.Y)

        gPath.AddLine(RightButtonTop, LeftButtonTop) 'Right Top
        gPath.AddArc(New Rectangle(LeftButtonTop, New Size(ARCSIZE, ARCSIZE)), 270, 90) 'Left Top
        gPath.AddLine(ArcRightButtonTop, ArcRightButtomTop) 'Left Side
        ' Bottom-right arc box, occupying the same column as the top-right arc.
        Dim ArcRightButtonBottomRec As New Rectangle(LeftButtonTop.X, ArcLeftButtonBottom.Y, ARCSIZE, ARCSIZE)
        gPath.AddArc(ArcRightButtonBottomRec, 0, 90) 'Left Buttom
        gPath.AddLine(ArcRightButtonBottom, RightArrowUpper) 'Buttom
        gPath.AddLine(RightArrowUpper, RightArrowBottom)
        gPath.AddLine(RightArrowBottom, RightArrowRight)
        gPath.AddLine(RightArrowRight, RightArrowCrossbase) 'Right Bottom
        gPath.AddArc(New Rectangle(ArcLeftButtonBottom, New Size(ARCSIZE, ARCSIZE)), 90, 90)

        gPath.AddLine(ArcLeftButtonBottom, ArcLeftButtomTop)

        Dim ArcLeftButtonTopRec As New Rectangle(ArcLeftButtomTop.X, RightButtonTop.Y, ARCSIZE, ARCSIZE)
        gPath.AddArc(ArcLeftButtonTopRec, 180, 90)
        ' End point of the top-left arc, joined back to the start so the path closes.
        Dim golpe As New Point(ArcLeftButtonTopRec.Left + ArcLeftButtonTopRec.Width, ArcLeftButtonTopRec.Top)
        gPath.AddLine(golpe, RightButtonTop)

        ' The fill is drawn after the outline, so it covers the inner half of the 2-pixel stroke.
        Dim pen As New Pen(Brushes.Black, 2)
        grap.DrawPath(pen, gPath)
        grap.FillPath(Brushes.LemonChiffon, gPath)
        pen.Dispose()
        gPath.Dispose()
    End Sub

    Private Sub FBalloon_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        btnOk.Text = mOkText
        lblCom.Text = mMessage
        ' Pixels in the form's back colour are shown as transparent, so only the painted path
        ' appears.
        Me.TransparencyKey = Me.BackColor
        'this is confusing, but its just for centering the message and the Ok Button
        Dim dif As Integer = Me.lblCom.Top - 20
        lblCom.Top -= (dif - 1)
        btnOk.Top -= (dif - 1)
        lblCom.Left = ARCSIZE + 1
        ' Leaves one ARCSIZE margin plus one pixel on each side of the label.
        Me.Width = lblCom.Width + (2 * ARCSIZE) + 2
        'I dont need the 'Left' property to be exactly on its central position, therefore MOD is neglected.
        btnOk.Left = (Me.Width - Me.btnOk.Width) \ 2
        ' Distance from the form's top to the arrow tip: below the button, the bottom arc's
        ' height, then the arrow's length.
        Dim hei As Integer = btnOk.Location.Y + btnOk.Height + ARCSIZE + ARROW_LENGTH
        ' Offsets the form by the tip's position inside it, so the tip lands exactly on (mLocX,
        ' mlocY).
        Dim LoB As Point = New Point(mLocX - (lblCom.Left + lblCom.Width - ARROW_RIGHT), mlocY - hei)
        Me.Location = LoB
        Me.lblCom.BackColor = Color.LemonChiffon
        Me.btnOk.BackColor = Color.LemonChiffon
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Me.Close()
    End Sub
End Class
