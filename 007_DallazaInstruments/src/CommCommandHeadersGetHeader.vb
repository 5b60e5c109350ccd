Imports Dallaza.Communication

''' <summary>
''' Reads heading line Number (1-4): "HEADER,n" answered "HEADER,n,ff,text" with the font and 24
''' characters of text.
''' </summary>
Public Class CommCommandHeadersGetHeader
    Inherits CommCommand
    Private mNumber As Integer
    Private mFont As Integer
    Private mText As String = ""

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "GET HEADING", "", 500, CommPriority.Low, "")
    End Sub

    Public Property Number() As Integer
        Get
            Return mNumber
        End Get
        Set(ByVal value As Integer)
            mNumber = value
        End Set
    End Property

    Public ReadOnly Property Font() As Integer
        Get
            Return mFont
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return mText
        End Get
    End Property

    Public Overrides Sub Start()
        mValue = "HEADER," & mNumber.ToString & ControlChars.CrLf
        ResponsePattern = "HEADER," & mNumber.ToString & ",(?<font>\d{2}),(?<text>[^\r\n]{24})\r\n"
        MyBase.Start()
    End Sub

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        mFont = Integer.Parse(e.Match.Groups("font").Value)
        mText = e.Match.Groups("text").Value
    End Sub
End Class
