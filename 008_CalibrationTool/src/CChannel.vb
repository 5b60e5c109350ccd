''' <summary>
''' Holds one channel's latest ADC reading and a separately set microvolt value. Each new reading is
''' fed to its own Stability tracker, so IsStable reflects how steady the recent readings have been.
''' SetZero takes the current reading as the offset that AdcPointsFromZero subtracts, so it should
''' be called after a reading has been set.
''' </summary>
Public Class CChannel
    Private m_Microvolts As Integer

    Private m_AdcPoints As Integer
    Public Property AdcPoints() As Integer
        Get
            Return m_AdcPoints
        End Get
        Set(ByVal value As Integer)
            m_AdcPoints = value
            ' Every assignment counts as a sample, even an unchanged value, so the stability
            ' window moves forward with each reading.
            m_Stability.AddSample(value)
        End Set
    End Property

    Private m_AdcPointsAtZero As Integer
    Public ReadOnly Property AdcPointsFromZero() As Integer
        Get
            ' The offset stays 0 until SetZero is called; for example, zeroed at 1200 and now
            ' reading 1500 gives 300.
            Return AdcPoints - m_AdcPointsAtZero
        End Get
    End Property

    Public Property Microvolts() As Integer
        Get
            Return m_Microvolts
        End Get
        Set(ByVal value As Integer)
            m_Microvolts = value
        End Set
    End Property

    Public ReadOnly Property MillivoltsFormatted() As String
        Get
            ' Division gives a Double, so 12345 microvolts shows as "12.345".
            Return Format(m_Microvolts / 1000, "##0.000")
        End Get
    End Property

    Private m_Stability As Stability
    Public Sub New(ByVal StabilityTimeMs As Integer, ByVal StabilityRangePt As Integer)
        MyBase.new()

        m_Stability = New Stability(StabilityTimeMs, StabilityRangePt)

    End Sub

    Public Sub SetZero()
        m_AdcPointsAtZero = m_AdcPoints
    End Sub

    Public Sub ResetStability()
        m_Stability.Reset()
    End Sub

    Public ReadOnly Property IsStable() As Boolean
        Get
            Return m_Stability.IsStable()
        End Get
    End Property

End Class
