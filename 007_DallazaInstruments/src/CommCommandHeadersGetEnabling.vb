Imports Dallaza.Communication

''' <summary>
''' Reads the heading enabling: "HEADEN" answered "HEADEN,enabling,count".
''' </summary>
Public Class CommCommandHeadersGetEnabling
    Inherits CommCommand
    Private mCount As Integer
    Private mEnabling As Integer

    Public Sub New(ByVal CommPort As CommPort)
        ' Each field in the pattern is exactly one digit, so an answer with a two-digit count such
        ' as "HEADEN,1,12" does not match.
        MyBase.New(CommPort, "GET HEADINGS ENABLING", "HEADEN" & ControlChars.CrLf, 1000, CommPriority.Low, "HEADEN,(?<en>\d),(?<count>\d)\r\n")
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mCount
        End Get
    End Property

    Public ReadOnly Property Enabling() As Integer
        Get
            Return mEnabling
        End Get
    End Property

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        ' The pattern has already limited each group to a single digit, so both parsed values fall
        ' in 0 to 9.
        mEnabling = Integer.Parse(e.Match.Groups("en").Value)
        mCount = Integer.Parse(e.Match.Groups("count").Value)
    End Sub
End Class
