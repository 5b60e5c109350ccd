Imports Dallaza.Communication

''' <summary>
''' Selects the print format (vector) that the memory commands work on, "FORMAT,n", or turns the
''' format (Motorola) mode on or off, "FORMAT,ON" / "FORMAT,OFF".
''' </summary>
Public Class CommCommandSetFormat
    Inherits CommCommand

    Public Enum onOff
        OFF = 0
        [ON] = 1
    End Enum

    Public Sub New(ByVal CommPort As CommPort, ByVal VectorNumber As Integer)
        MyBase.New(CommPort, "SET FORMAT", "FORMAT," & VectorNumber.ToString & ControlChars.CrLf, 3000, CommPriority.Low, "OK\r\n")
    End Sub

    Public Sub New(ByVal CommPort As CommPort, ByVal State As onOff)
        MyBase.New(CommPort, "SET FORMAT", "FORMAT," & State.ToString & ControlChars.CrLf, 3000, CommPriority.Low, "OK\r\n")
    End Sub
End Class
