Imports Dallaza.Communication

''' <summary>
''' Stores the setup sent in setup mode. Answer: OK.
''' </summary>
Public Class CommCommandSaveSetup
    Inherits CommCommand

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "SAVESETUP", "SAVESETUP" & ControlChars.CrLf, 2000, CommPriority.Low, "OK\r\n")
    End Sub
End Class
