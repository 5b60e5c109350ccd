' Sends UNLOCK with the password zero-padded to five digits, so 42 becomes 00042, and waits up to
' 3500 ms for OK.
Imports Dallaza.Communication

Public Class CommCommandUnlockPassword
    Inherits CommCommand
    Public Sub New(ByVal CommPort As CommPort, ByVal Password As Integer)
        MyBase.New(CommPort, "Unlock password", "UNLOCK," & Format(Password, "00000") & ControlChars.CrLf)
        Me.TimeOut = 3500
        Me.ResponsePattern = "OK\r\n"
    End Sub
End Class
