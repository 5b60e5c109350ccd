Imports Dallaza.Communication

''' <summary>
''' Writes heading line Number (1-4): "HEADER,n,ff,text". Answer: OK.
''' </summary>
Public Class CommCommandHeadersSetHeader
    Inherits CommCommand
    Private mNumber As Integer
    Private mFont As Integer
    Private mText As String = ""

    Public Sub New(ByVal CommPort As CommPort)
        ' The frame is built in Start, so Number, Font and Text must be set first; OK is the only
        ' accepted answer.
        MyBase.New(CommPort, "SET HEADING", "", 500, CommPriority.Low, "OK\r\n")
    End Sub

    Public Property Number() As Integer
        Get
            Return mNumber
        End Get
        Set(ByVal value As Integer)
            mNumber = value
        End Set
    End Property

    Public Property Font() As Integer
        Get
            Return mFont
        End Get
        Set(ByVal value As Integer)
            mFont = value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return mText
        End Get
        Set(ByVal value As String)
            mText = value
        End Set
    End Property

    Public Overrides Sub Start()
        ' Font is padded to two digits, so 5 becomes "05", and Text goes out as given, with no
        ' padding to 24 characters. For example, Number 2, Font 5 and Text "ABC" send
        ' "HEADER,2,05,ABC" and CRLF.
        mValue = "HEADER," & mNumber.ToString & "," & Format(mFont, "00") & "," & mText & ControlChars.CrLf
        MyBase.Start()
    End Sub
End Class
