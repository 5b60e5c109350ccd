' Queries the instrument with the PID command and turns its fixed-width reply into gross and tare
' weights plus a PID string. The constructor sets the command text, a 2000 ms timeout and the
' reply pattern. OnValidate then reads the named groups of that pattern and fills the three fields
' that the properties expose. Until a reply has been parsed, GrossWeight and TareWeight each
' return a fresh empty DataWeight and PID returns Nothing.
Imports Dallaza.Communication
Imports Dallaza

Public Class CommCommandAlibiPID
    Inherits CommCommand
    Private m_GrossWeight As DataWeight
    Public ReadOnly Property GrossWeight() As DataWeight
        Get
            If (m_GrossWeight Is Nothing) Then Return New DataWeight
            Return m_GrossWeight
        End Get
    End Property
    Private m_TareWeight As DataWeight
    Public ReadOnly Property TareWeight() As DataWeight
        Get
            If (m_TareWeight Is Nothing) Then Return New DataWeight
            Return m_TareWeight
        End Get
    End Property
    Private m_PID As String
    Public ReadOnly Property PID() As String
        Get
            Return m_PID
        End Get
    End Property
    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "ALIBI PID", "PID" + ControlChars.CrLf)
        Me.TimeOut = 2000
        ' The reply carries a one-digit scale, a ten-character gross field, a two-character tare
        ' type, a ten-character tare field, a two-character unit, and a PID of five digits, a dash
        ' and six digits.
        Me.ResponsePattern = "PID(?<stability>\w\w),(?<scale>\d)," & _
                             "(?<gross>[\.|\-|\x20|\d]{10})[\w\x20]{2}" & _
                             ",(?<taretype>[\w\x20]{2})" & _
                             "(?<tare>[\.|\-|\x20|\d]{10})" & _
                             "(?<unitmeasure>[\w\x20]{2})" & _
                             ",(?<pidvalue>(\d{5}-\d{6}))[\r\n]"
    End Sub

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        Dim scale As String = e.Match.Groups("scale").Value
        Dim gross As String = e.Match.Groups("gross").Value
        Dim taretype As String = e.Match.Groups("taretype").Value
        Dim tare As String = e.Match.Groups("tare").Value
        Dim unit As String = e.Match.Groups("unitmeasure").Value
        Dim curpidvalue As String = e.Match.Groups("pidvalue").Value
        m_GrossWeight = New DataWeight(Convert.ToDecimal(Val(gross)), unit)
        ' Decimals come from the dot's 1-based position: gross "    12.345" has length 10 and the
        ' dot at 7, giving NumDec 3. Without a dot, NumDec is left unchanged.
        Dim dot As Integer = InStr(gross, ".")
        If dot > 0 Then
            m_GrossWeight.NumDec = gross.Length - dot
        End If
        m_GrossWeight.NumScale = Val(scale)

        m_TareWeight = New DataWeight(Convert.ToDecimal(Val(tare)), unit)
        m_TareWeight.NumDec = m_GrossWeight.NumDec
        ' Tare reuses the gross unit and decimals, and tare type PT marks it as preset.
        If taretype = "PT" Then m_TareWeight.Preset = True
        m_TareWeight.NumScale = Val(scale)

        m_PID = curpidvalue
    End Sub
End Class
