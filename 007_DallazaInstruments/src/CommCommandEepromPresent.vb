Imports Dallaza.Communication

''' <summary>
''' Asks whether the weigh list memory is there; ERR32 when there is none. Answer: OK.
''' </summary>
Public Class CommCommandEepromPresent
    Inherits CommCommand

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "EEPRES", "EEPRES" & ControlChars.CrLf, 2000, CommPriority.Low, "OK\r\n")
    End Sub
End Class
