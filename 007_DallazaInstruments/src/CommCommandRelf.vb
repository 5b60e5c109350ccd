Imports Dallaza.Communication

''' <summary>
''' Reads the release block: 28 or 32 fixed-width characters (hardware, legal, release, sub
''' release, bug release, firmware name, language, key and pic levels, COM data) in Version and
''' Response.
''' </summary>
Public Class CommCommandRelf
    Inherits CommCommand
    Private mVersion As String = ""

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "RELEASE", "RELF" & ControlChars.CrLf)
        Me.TimeOut = 2000
        Me.ResponsePattern = "RELF,(?<ver>[^\r\n]{28}([^\r\n]{4})?)\r\n"
    End Sub

    Public ReadOnly Property Version() As String
        Get
            Return mVersion
        End Get
    End Property

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        mVersion = e.Match.Groups("ver").Value
        mResponse = mVersion
    End Sub
End Class
