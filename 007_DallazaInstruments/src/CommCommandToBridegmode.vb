' Either sets bridge mode on a given port or, when the port is negative, queries it. A
' non-negative port sends BRIDGE followed by the port and expects OK. A negative port sends a bare
' BRIDGE and expects the port count back.
Imports Dallaza.Communication
Public Class CommCommandToBridegmode
    Inherits CommCommand

    Private mBridgePorts As Integer
    Public Sub New(ByVal CommPort As CommPort, ByVal port As Integer)
        MyBase.New(CommPort, "set instrument's com porta brideg mode", "BRIDGE" & IIf(port >= 0, port.ToString(), "") & ControlChars.CrLf)
        Me.TimeOut = 500
        If (port >= 0) Then
            Me.ResponsePattern = "OK\r\n"
        Else
            Me.ResponsePattern = "BRIDGE:(?<ports>\d+)\r\n"
        End If
    End Sub

    Protected Overrides Sub OnValidate(ByVal e As Communication.CommCommandValidateEventArgs)
        ' After an OK reply the pattern has no ports group, so its Value is empty, TryParse fails
        ' and BridgePorts becomes -1.
        If Not Integer.TryParse(e.Match.Groups("ports").Value, mBridgePorts) Then
            mBridgePorts = -1
        End If
    End Sub

    Public ReadOnly Property BridgePorts() As Integer
        Get
            Return mBridgePorts
        End Get
    End Property
End Class
