Imports Dallaza.Communication

''' <summary>
''' Reads the version of the setup environment, which the instrument answers only while it is in
''' setup; Response is "" otherwise.
''' </summary>
Public Class CommCommandVers
    Inherits CommCommand

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "SETUP VERSION", "VERS" & ControlChars.CrLf)
        Me.TimeOut = 1000
        Me.ResponsePattern = "VERS,(?<ver>[^\r\n]*)\r\n"
    End Sub

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        mResponse = e.Match.Groups("ver").Value
    End Sub
End Class
