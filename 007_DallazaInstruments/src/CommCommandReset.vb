Imports Dallaza.Communication

''' <summary>
''' Restarts the instrument (it leaves setup). Answer: OK.
''' </summary>
Public Class CommCommandReset
    Inherits CommCommand

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "RESET", "RESET" & ControlChars.CrLf, 2000, CommPriority.Low, "OK\r\n")
    End Sub
End Class
