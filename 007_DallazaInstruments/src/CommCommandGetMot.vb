Imports Dallaza.Communication

''' <summary>
''' Reads the memory of the selected format. With LengthOnly it asks its length in bytes,
''' "GETMOT" answered "GETMOT,LLLL" (hex); otherwise Count bytes from Offset, "GETMOT,OOOO,CC"
''' answered "GETMOT,OOOO," and the bytes as hex pairs, which Stream holds.
''' </summary>
Public Class CommCommandGetMot
    Inherits CommCommand
    Private mLength As Integer
    Private mStream As String = ""

    Public Sub New(ByVal CommPort As CommPort, ByVal LengthOnly As Boolean, Optional ByVal Count As Integer = 0, Optional ByVal Offset As Integer = 0)
        MyBase.New(CommPort, "GET MOT", "", 2000, CommPriority.Low, "")
        If LengthOnly Then
            mValue = "GETMOT" & ControlChars.CrLf
            ResponsePattern = "GETMOT,(?<len>[0-9A-Fa-f]{4})\r\n"
        Else
            Dim off As String = Hex(Offset).PadLeft(4, "0"c)
            mValue = "GETMOT," & off & "," & Hex(Count).PadLeft(2, "0"c) & ControlChars.CrLf
            ResponsePattern = "GETMOT," & off & ",(?<data>[0-9A-Fa-f]*)\r\n"
        End If
    End Sub

    Public ReadOnly Property Length() As Integer
        Get
            Return mLength
        End Get
    End Property

    Public ReadOnly Property Stream() As String
        Get
            Return mStream
        End Get
    End Property

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        If e.Match.Groups("len").Success Then mLength = Convert.ToInt32(e.Match.Groups("len").Value, 16)
        mStream = e.Match.Groups("data").Value
    End Sub
End Class
