Imports Dallaza.Communication

''' <summary>
''' Sets the heading enabling: "HEADEN,enabling,count". Answer: OK.
''' </summary>
Public Class CommCommandHeadersSetEnabling
    Inherits CommCommand
    Private mCount As Integer
    Private mEnabling As Integer

    Public Sub New(ByVal CommPort As CommPort)
        ' The command text is left empty here and built in Start, so Enabling and Count can be set
        ' after construction; OK is the only accepted answer.
        MyBase.New(CommPort, "SET HEADINGS ENABLING", "", 500, CommPriority.Low, "OK\r\n")
    End Sub

    Public Property Count() As Integer
        Get
            Return mCount
        End Get
        Set(ByVal value As Integer)
            mCount = value
        End Set
    End Property

    Public Property Enabling() As Integer
        Get
            Return mEnabling
        End Get
        Set(ByVal value As Integer)
            mEnabling = value
        End Set
    End Property

    Public Overrides Sub Start()
        ' The text is rebuilt from the current properties on each Start. For example, Enabling 1
        ' and Count 3 send "HEADEN,1,3" and CRLF; there is no padding or range check.
        mValue = "HEADEN," & mEnabling.ToString & "," & mCount.ToString & ControlChars.CrLf
        MyBase.Start()
    End Sub
End Class
