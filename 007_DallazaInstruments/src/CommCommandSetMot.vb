Imports Dallaza.Communication

''' <summary>
''' Writes the memory of the selected format: Stream (hex pairs) at Address, "SETMOT,AAAA,data";
''' with Finish it closes the writing, "SETMOT,END". Answer: OK.
''' </summary>
Public Class CommCommandSetMot
    Inherits CommCommand
    Private mFinish As Boolean
    Private mAddress As Integer
    Private mStream As String = ""

    Public Sub New(ByVal CommPort As CommPort, ByVal Finish As Boolean)
        MyBase.New(CommPort, "SET MOT", "", 2000, CommPriority.Low, "OK\r\n")
        mFinish = Finish
    End Sub

    Public Property Address() As Integer
        Get
            Return mAddress
        End Get
        Set(ByVal value As Integer)
            mAddress = value
        End Set
    End Property

    Public Property Stream() As String
        Get
            Return mStream
        End Get
        Set(ByVal value As String)
            mStream = value
        End Set
    End Property

    Public Overrides Sub Start()
        If mFinish Then
            mValue = "SETMOT,END" & ControlChars.CrLf
        Else
            mValue = "SETMOT," & Hex(mAddress).PadLeft(4, "0"c) & "," & mStream & ControlChars.CrLf
        End If
        MyBase.Start()
    End Sub
End Class
