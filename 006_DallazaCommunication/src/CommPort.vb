''' <summary>
''' State of a CommPort: set Open by Open, Closed by Close or by a failed open.
''' </summary>
Public Enum CommPortState
    Closed = 0
    Open = 1
End Enum

''' <summary>
''' Base of the ports that commands run on. AlreadyInUse is True while a command is running on
''' any port, so a caller that opens a port itself can wait for the running command to end.
''' </summary>
Public MustInherit Class CommPort
    Private Shared mAlreadyInUse As Boolean = False
    Private mState As CommPortState = CommPortState.Closed

    Public Shared Property AlreadyInUse() As Boolean
        Get
            Return mAlreadyInUse
        End Get
        Friend Set(ByVal value As Boolean)
            mAlreadyInUse = value
        End Set
    End Property

    Public Property State() As CommPortState
        Get
            Return mState
        End Get
        Protected Set(ByVal value As CommPortState)
            mState = value
        End Set
    End Property

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return mState = CommPortState.Open
        End Get
    End Property

    Public Overridable Function Open() As Boolean
        mState = CommPortState.Open
        Return True
    End Function

    Public Overridable Function Close() As Boolean
        mState = CommPortState.Closed
        Return True
    End Function

    Public MustOverride Function Read() As String
    Public MustOverride Function Write(ByVal Command As CommCommand) As Boolean
    Public MustOverride Function Purge() As Boolean
    Public MustOverride Sub SetBaudRate(ByVal BaudRate As Integer)

    ''' <summary>
    ''' Writes a line of the communication log to the debug output.
    ''' </summary>
    Public Overridable Sub InsertDatalog(ByVal msg As String)
        System.Diagnostics.Debug.Write(msg)
    End Sub

End Class

''' <summary>
''' The port numbers that the programs compare with SerialPort.Port: 0 is the link that is not a
''' numbered COM port (network, pipe).
''' </summary>
Public Enum Ports
    PORT_232 = 0
End Enum

Public Enum PortType
    COM = 0
End Enum
