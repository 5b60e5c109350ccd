Imports Dallaza.Communication

''' <summary>
''' Leaves setup without saving. Answer: OK.
''' </summary>
Public Class CommCommandClear
    Inherits CommCommand

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "CLEAR", "CLEAR" & ControlChars.CrLf, 2000, CommPriority.Low, "OK\r\n")
    End Sub
End Class
