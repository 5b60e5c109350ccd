' Shows a top-most progress window with a 0 to 100 bar that worker threads can drive. Each update,
' text or close request is routed through a delegate and Invoke when it comes from another thread.
' The delegates are created in Load, so the form must be loaded before any cross-thread call.
' UpdateProgressBar animates the bar in up to ten steps, pausing 50 ms after each, and this blocks
' the calling thread.
Imports System.Threading

Public Class FWait

    Private mElements As Integer

    Public Sub New(ByVal caption As String, ByVal elements As Integer)
        InitializeComponent()
        Me.Text = " " & caption
        mElements = elements
        pgbWait.Value = 0
    End Sub

    Public Property Elements() As Integer
        Get
            Return mElements
        End Get
        Set(ByVal value As Integer)
            mElements = value
        End Set
    End Property

    Public Sub SetProgressBarValue(ByVal value As Integer)
        pgbWait.Value = value
    End Sub


    ''' <summary>
    ''' element is the number of items done. Passing a value of zero or more for elements replaces
    ''' the stored total for this call only.
    ''' </summary>
    Public Sub UpdateProgressBar(ByVal element As Integer, Optional ByVal elements As Integer = -1)

        Dim val As Integer = mElements
        If elements >= 0 Then val = elements

        Dim pos As Integer = 0
        ' When the total is zero or less, the target position stays at 0.
        If val > 0 Then
            ' For example, element 3 of 12 gives a target of 25.
            pos = CInt(element / val * 100)
            If pos > 100 Then pos = 100
        End If
        Dim pgbv As Integer = pgbWait.Value
        ' A bar already past the target is set back to the target at once, without animation.
        If pgbv > pos Then
            pgbv = pos
            If Me.InvokeRequired Then Me.Invoke(UpdateBar, pgbv) Else pgbWait.Value = pgbv
        End If

        Dim diff As Integer = pos - pgbv
        If diff = 0 Then Return

        ' For example, a difference of 25 gives a step of ceil(2.5) = 3, so the bar moves 3, 6,
        ' ..., 24 and then stops at 25. Ten steps of at least diff/10 always reach the target.
        Dim [step] As Integer = CInt(Math.Ceiling(diff / 10))
        If [step] = 0 Then [step] = 1

        Dim i As Integer = 0
        Dim n As Integer
        Do
            n = pgbWait.Value + [step]
            If n > 100 Then n = 100
            If n > pos Then n = pos
            If Me.InvokeRequired Then Me.Invoke(UpdateBar, n) Else pgbWait.Value = n
            Thread.Sleep(50)
            If n = 100 OrElse n = pos Then Exit Do
            i += 1
        Loop While i < 10
        ' At 100 the full bar stays on screen for 500 ms before the call returns.
        If pgbWait.Value = 100 Then Thread.Sleep(500)

    End Sub

    Private UpdateBar As UpdateBarDelegate
    Private Delegate Sub UpdateBarDelegate(ByVal value As Integer)

    Private CloseMe As CloseMeDelegate
    Private Delegate Sub CloseMeDelegate()

    Private SetTextD As SetTexDelegate
    Private Delegate Sub SetTexDelegate(ByVal text As String)

    ''' <summary>
    ''' The delegates are built here, so an Invoke made before Load would pass Nothing.
    ''' </summary>
    Private Sub FWait_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.TopMost = True
        UpdateBar = New UpdateBarDelegate(AddressOf UpdateBarExe)
        CloseMe = New CloseMeDelegate(AddressOf CloseMeExe)
        SetTextD = New SetTexDelegate(AddressOf SetTextExe)
    End Sub

    Private Sub UpdateBarExe(ByVal value As Integer)
        pgbWait.Value = value
    End Sub

    Private Sub CloseMeExe()
        Close()
        ' Mono ignores the close of a form outside the active modal dialog (FConfiguration's import).
        Dispose()
    End Sub

    Public Sub Terminate()
        If Me.InvokeRequired Then
            Me.Invoke(CloseMe)
        Else
            CloseMeExe()
        End If
    End Sub

    Private Sub SetTextExe(ByVal text As String)
        Me.Text = " " & text
    End Sub

    Public Sub SetText(ByVal text As String)
        If Me.InvokeRequired Then
            Me.Invoke(SetTextD, text)
        Else
            SetTextExe(text)
        End If
    End Sub

End Class
