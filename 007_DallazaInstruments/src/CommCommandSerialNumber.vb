' Sends SN with a 2000 ms timeout and keeps the digits after "SN: " as a string, so leading zeros
' survive. SN is Nothing until a reply is parsed.
Imports Dallaza.Communication

Public Class CommCommandSerialNumber
    Inherits CommCommand
    Private mSN As String
    Public ReadOnly Property SN() As String
        Get
            Return mSN
        End Get
    End Property
    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "SERIAL NUMBER", "SN" + ControlChars.CrLf)
        Me.TimeOut = 2000
        Me.ResponsePattern = "SN: (?<sn>\d+)[\r\n]"
    End Sub
    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        mSN = e.Match.Groups("sn").Value
    End Sub

End Class
