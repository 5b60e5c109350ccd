Imports Dallaza.Communication
Imports Dallaza

''' <summary>
''' Reads the net weight: stability (ST stable, US unstable), scale number, the value in a
''' ten-character field and a two-character unit, e.g. "READST,1,     12.50kg". The answer
''' "WEIGHLIST" instead is the instrument's request that the program read its weigh list: Weight
''' then reads as "WEIGHLIST".
''' </summary>
Public Class CommCommandReadWeight
    Inherits CommCommand
    Private m_Weight As DataWeight

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "READ WEIGHT", "READ" & ControlChars.CrLf)
        Me.TimeOut = 1000
        Me.ResponsePattern = "READ(?<stability>ST|US),(?<scale>\d),(?<weight>[\.\-\x20\d]{10})(?<unitmeasure>[\w\x20]{2})\r\n|(?<weighlist>WEIGHLIST)\r\n"
    End Sub

    Public ReadOnly Property Weight() As DataWeight
        Get
            If m_Weight Is Nothing Then Return New DataWeight
            Return m_Weight
        End Get
    End Property

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        If e.Match.Groups("weighlist").Success Then
            m_Weight = New WeighListRequest
            Return
        End If
        Dim value As String = e.Match.Groups("weight").Value
        m_Weight = New DataWeight(Convert.ToDecimal(Val(value)), e.Match.Groups("unitmeasure").Value.Trim)
        Dim dot As Integer = InStr(value, ".")
        If dot > 0 Then m_Weight.NumDec = value.Length - dot
        m_Weight.NumScale = Val(e.Match.Groups("scale").Value)
        m_Weight.Stable = (e.Match.Groups("stability").Value = "ST")
    End Sub

    Private Class WeighListRequest
        Inherits DataWeight

        Public Overrides Function ToString() As String
            Return "WEIGHLIST"
        End Function
    End Class
End Class
