Imports Dallaza.Communication

''' <summary>
''' Reads the firmware version; Response is the version text followed by CRLF, "" when no answer
''' came.
''' </summary>
Public Class CommCommandVer
    Inherits CommCommand

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "VERSION", "VER" & ControlChars.CrLf)
        Me.TimeOut = 1000
        Me.ResponsePattern = "VER,(?<ver>[^\r\n]*)\r\n"
    End Sub

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        mResponse = e.Match.Groups("ver").Value & ControlChars.CrLf
    End Sub
End Class
