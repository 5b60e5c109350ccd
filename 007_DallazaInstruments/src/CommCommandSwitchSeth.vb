' Sends ESC followed by #P, with no line terminator, and records whether the instrument replied ON
' or OFF.
Imports Dallaza.Communication
Public Class CommCommandSwitchSeth
    Inherits CommCommand

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "Switch SETH command mode", Chr(27) + "#P")
        Me.ResponsePattern = "(?<state>(ON|OFF))\r\n"
    End Sub

    Private mCommandState As Boolean
    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        ' CommandState is True only after an ON reply. An OFF reply, or no reply yet, leaves it
        ' False.
        If e.Match.Groups("state").Value.ToUpper(
                System.Globalization.CultureInfo.InvariantCulture) = "ON" Then
            mCommandState = True
        Else
            mCommandState = False
        End If
    End Sub

    Public ReadOnly Property CommandState() As Boolean
        Get
            Return mCommandState
        End Get
    End Property

End Class
