Imports Dallaza.Communication

''' <summary>
''' Takes the instrument into setup: "SETUP" alone, or "SETUP,password,L" where L is 1 to keep
''' the baud rate. ERR03 means it is already in setup, ERR07 that the password is wrong.
''' </summary>
Public Class CommCommandGotoSetup
    Inherits CommCommand

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "GOTO SETUP", "SETUP" & ControlChars.CrLf, 1000, CommPriority.Low, "OK\r\n")
    End Sub

    Public Sub New(ByVal CommPort As CommPort, ByVal LockBaud As Boolean, ByVal Password As String)
        MyBase.New(CommPort, "GOTO SETUP", "SETUP," & Password & "," & IIf(LockBaud, "1", "0") & ControlChars.CrLf, 1000, CommPriority.Low, "OK\r\n")
    End Sub
End Class
