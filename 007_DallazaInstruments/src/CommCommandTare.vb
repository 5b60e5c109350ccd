Imports Dallaza.Communication

''' <summary>
''' Tares the scale with the weight on it; ERR03 when the instrument refuses (unstable weight). Answer: OK.
''' </summary>
Public Class CommCommandTare
    Inherits CommCommand

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "TARE", "TARE" & ControlChars.CrLf, 2000, CommPriority.Low, "OK\r\n")
    End Sub
End Class
