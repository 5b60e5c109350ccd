''' <summary>
''' Result of a command. Number follows CommCommandExceptionType: -1 no answer, 0 no error, nn
''' the instrument's ERRnn reply.
''' </summary>
Public Class CommCommandException
    Inherits ApplicationException

    Public Enum Errors As Integer
        ScaleNotResponding = CommCommandExceptionType.ERRM1
        NoError = CommCommandExceptionType.ERR00
        AlreadyInSetup = CommCommandExceptionType.ERR03
    End Enum

    Private mNumber As Integer

    Public Sub New(ByVal err As Errors)
        Me.New(CInt(err))
    End Sub

    Public Sub New(ByVal number As Integer)
        MyBase.New(DescriptionOf(number))
        mNumber = number
    End Sub

    Public ReadOnly Property Number() As Integer
        Get
            Return mNumber
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return Message
        End Get
    End Property

    Private Shared Function DescriptionOf(ByVal number As Integer) As String
        If [Enum].IsDefined(GetType(CommCommandExceptionMeaning), number) Then
            Return CType(number, CommCommandExceptionMeaning).ToString()
        End If
        Return "ERR" & Format(number, "00")
    End Function
End Class

''' <summary>
''' Values of LastException.Number that callers test by name.
''' </summary>
Public Enum LastClientException As Integer
    Timeout = CommCommandExceptionType.ERRM1
    NoError = CommCommandExceptionType.ERR00
End Enum
