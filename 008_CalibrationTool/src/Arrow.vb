''' <summary>
''' The pointer label beside the calibration points and the equalization channels. It shakes to
''' call for attention, turns green when a capture is ready, and glides to another row: MoveTo
''' returns True while the move goes on and calls its callback once the row is reached.
''' </summary>
Public Class Arrow

    Private Const STEP_PIXELS As Integer = 4
    Private Const SHAKE_PIXELS As Integer = 2

    Private ReadOnly m_Label As Label
    Private ReadOnly m_IsAnimated As Boolean
    ''' <summary>
    ''' The one 40 ms timer drives both the shake and the glide, and it stays enabled while either
    ''' is active.
    ''' </summary>
    Private WithEvents m_Timer As New Timer With {.Interval = 40}
    Private m_IsMoving As Boolean
    Private m_DestTop As Integer
    Private m_OnMoved As OnArrowMovedDelegate
    Private m_IsShaking As Boolean
    Private m_HomeLeft As Integer
    ''' <summary>
    ''' The sign flips on each tick, so the label alternates between two pixels right and two pixels
    ''' left of its home position.
    ''' </summary>
    Private m_ShakeSide As Integer = 1

    ''' <summary>
    ''' Without IsAnimated the arrow jumps to its row at once.
    ''' </summary>
    Public Sub New(ByVal aLabel As Label, ByVal IsAnimated As Boolean)
        m_Label = aLabel
        m_IsAnimated = IsAnimated
        m_HomeLeft = aLabel.Left
    End Sub

    Public Sub Show(ByVal IsVisible As Boolean, ByVal IsShaking As Boolean)
        m_Label.Visible = IsVisible
        If IsVisible And IsShaking Then
            ShakeStart()
        Else
            ShakeStop()
        End If
    End Sub

    Public Sub ShakeStart()
        m_Label.Visible = True
        If Not m_IsShaking Then
            ' Home is captured only when shaking begins, so a repeated call never saves a shaken
            ' offset as home.
            m_HomeLeft = m_Label.Left
            m_IsShaking = True
        End If
        m_Timer.Enabled = True
    End Sub

    Private Sub ShakeStop()
        If m_IsShaking Then
            m_IsShaking = False
            m_Label.Left = m_HomeLeft
        End If
        ' The timer keeps running if a glide is still in progress.
        m_Timer.Enabled = m_IsMoving
    End Sub

    Public Sub BringToFront()
        m_Label.BringToFront()
    End Sub

    Public Sub ColorGreen(ByVal IsGreen As Boolean)
        m_Label.ForeColor = If(IsGreen, Color.Green, Color.Red)
    End Sub

    Public Property Top() As Integer
        Get
            Return m_Label.Top
        End Get
        Set(ByVal Value As Integer)
            ' Setting Top directly ends any glide, and its callback is then never called.
            m_IsMoving = False
            m_Label.Top = Value
        End Set
    End Property

    Public Function MoveTo(ByVal DestTop As Integer, ByVal OnMoved As OnArrowMovedDelegate) As Boolean
        ' A repeated call for the same destination during a glide returns True without restarting
        ' it or replacing the callback.
        If m_IsMoving And DestTop = m_DestTop Then Return True
        Dim IsForward As Boolean = DestTop > m_Label.Top
        ' When not animated or already at the row, it jumps, calls back at once and returns False.
        ' Here IsForward is False when the destination equals the current Top.
        If Not m_IsAnimated Or DestTop = m_Label.Top Then
            m_IsMoving = False
            m_Label.Top = DestTop
            If OnMoved IsNot Nothing Then OnMoved(IsForward)
            Return False
        End If
        m_DestTop = DestTop
        m_OnMoved = OnMoved
        m_IsMoving = True
        m_Timer.Enabled = True
        Return True
    End Function

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
        If m_IsShaking Then
            m_ShakeSide = -m_ShakeSide
            m_Label.Left = m_HomeLeft + m_ShakeSide * SHAKE_PIXELS
        End If
        If m_IsMoving Then
            Dim Distance As Integer = m_DestTop - m_Label.Top
            Dim IsForward As Boolean = Distance > 0
            ' Each step is at most 4 pixels, with a shorter last step. From 100 to 110, Top goes
            ' 104, 108, 110.
            m_Label.Top += Math.Sign(Distance) * Math.Min(STEP_PIXELS, Math.Abs(Distance))
            If m_Label.Top = m_DestTop Then
                m_IsMoving = False
                ' The timer stops unless a shake is still running.
                m_Timer.Enabled = m_IsShaking
                If m_OnMoved IsNot Nothing Then m_OnMoved(IsForward)
            End If
        End If
    End Sub

End Class
