''' <summary>
''' Decides whether samples have stayed inside a band of M_RangePoints for at least M_DurationTicks
''' milliseconds. M_TickCount is a small state: 0 means no window, 1 means a window has just started
''' at M_Tick0, and 2 means at least one later sample fell inside the band, stamped at M_Tick1.
''' AddSample widens the min/max, and any spread beyond the band restarts the window at the current
''' value. Reset drops back to state 0, so the next sample opens a new window.
''' </summary>
Public Class Stability
    Protected M_Min As Integer
    Protected M_Max As Integer
    Protected M_Tick0 As Integer 'min or max changes occur from here
    Protected M_Tick1 As Integer 'stability starts from here
    Protected M_TickCount As Integer

    Protected Class Sample
        Public Value As Integer
        Public TickCount As Integer
        Public Sub New(ByVal Value As Integer)
            Me.Value = Value
            TickCount = My.Computer.Clock.TickCount
        End Sub

    End Class

    Protected M_SampleFirst As Sample
    Protected M_TickCountAtSample As Queue(Of Integer)

    Protected M_DurationTicks As Integer
    Protected M_RangePoints As Integer

    Public Sub New( _
        ByVal StabilityTimeMs As Integer, _
        ByVal StabilityRangePt As Integer)

        ' Durations are compared with differences of Clock.TickCount, which counts milliseconds,
        ' so the time is stored as is.
        M_DurationTicks = StabilityTimeMs
        M_RangePoints = StabilityRangePt

        M_TickCount = 0
    End Sub

    Private Sub SetMinMax(ByVal Value As Integer)
        ' After SetSampleTick0 min equals max, so a value can't be above the max and below the min
        ' at once.
        If Value > M_Max Then M_Max = Value Else If Value < M_Min Then M_Min = Value
    End Sub

    Private Sub SetSampleTick0(ByVal Value As Integer)
        M_Tick0 = My.Computer.Clock.TickCount
        M_Min = Value : M_Max = Value
        M_TickCount = 1
    End Sub

    Private Sub SetSampleTick1(ByVal Value As Integer)
        M_Tick1 = My.Computer.Clock.TickCount
        SetMinMax(Value)
        M_TickCount = 2
    End Sub

    Protected Function IsWithinRange() As Boolean
        Return (M_Max - M_Min) <= M_RangePoints
    End Function

    Public Sub AddSample(ByVal Value As Integer)
        Select Case M_TickCount
            Case 0
                SetSampleTick0(Value)
            Case 1, 2
                SetMinMax(Value)
                ' With a range of 10 and samples 100, 105, 112, the last one spreads the band to
                ' 12, so the window restarts with min and max at 112.
                If IsWithinRange() Then SetSampleTick1(Value) Else SetSampleTick0(Value)
        End Select
    End Sub

    Public Sub Reset()
        M_TickCount = 0
    End Sub

    Public Function IsStable() As Boolean
        If M_TickCount = 2 Then
            Dim DurationPassed As Boolean
            ' M_Tick1 only moves when a sample arrives. With a duration of 2000, a window started
            ' at 5000 and a last in-range sample at 7100 give 2100, which is stable.
            DurationPassed = (M_Tick1 - M_Tick0) >= M_DurationTicks
            Return (IsWithinRange() And DurationPassed)
        Else
            Return False
        End If
    End Function
End Class
