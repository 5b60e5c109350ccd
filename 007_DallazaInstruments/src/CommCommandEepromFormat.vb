Imports Dallaza.Communication

''' <summary>
''' Empties the weigh list memory. Answer: OK.
''' </summary>
Public Class CommCommandEepromFormat
    Inherits CommCommand

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "EEFORMAT", "EEFORMAT" & ControlChars.CrLf, 2000, CommPriority.Low, "OK\r\n")
    End Sub
End Class
