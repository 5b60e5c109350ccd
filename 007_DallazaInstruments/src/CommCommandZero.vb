Imports Dallaza.Communication

''' <summary>
''' Zeroes the scale; ERR03 when the instrument refuses (unstable, or out of the zero range). Answer: OK.
''' </summary>
Public Class CommCommandZero
    Inherits CommCommand

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "ZERO", "ZERO" & ControlChars.CrLf, 2000, CommPriority.Low, "OK\r\n")
    End Sub
End Class
