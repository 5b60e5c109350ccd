Imports Dallaza.Communication

''' <summary>
''' Asks whether the instrument is legal for trade (OIML) and from which address the setup may be
''' written: "OIML,1,002000".
''' </summary>
Public Class CommCommandCheckOiml
    Inherits CommCommand
    Private mIsOiml As Boolean
    Private mWriteAddress As Integer

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "CHECK OIML", "OIML" & ControlChars.CrLf, 2000, CommPriority.Low, "OIML,(?<oiml>[01]),(?<add>[0-9A-Fa-f]{6})\r\n")
    End Sub

    Public ReadOnly Property IsOiml() As Boolean
        Get
            Return mIsOiml
        End Get
    End Property

    Public ReadOnly Property WriteAddress() As Integer
        Get
            Return mWriteAddress
        End Get
    End Property

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        mIsOiml = (e.Match.Groups("oiml").Value = "1")
        mWriteAddress = Convert.ToInt32(e.Match.Groups("add").Value, 16)
    End Sub
End Class
