Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' A request sent to an instrument and the reply awaited for it. Start runs the whole exchange
''' before it returns: it opens a closed port, writes Value, reads until ResponsePattern matches
''' the reply or TimeOut passes, hands the match to OnValidate and sets Done. LastException.Number
''' is then 0 on success, nn for an "ERRnn" reply and -1 when no answer came.
''' </summary>
Public Class CommCommand
    Implements IDisposable

    Public Enum CommPriority
        Low = 0
        Normal = 1
        High = 2
    End Enum

    Private Shared ReadOnly mGate As New Object
    Private Shared ReadOnly mErrorPattern As New Regex("ERR(?<n>\d{2})")

    Protected mCommPort As CommPort
    Protected mValue As String
    Protected mResponse As String = ""
    Protected mException As CommCommandException
    Protected m_Done As Boolean

    Private mName As String
    Private mTimeOut As Integer = 1000
    Private mPriority As CommPriority = CommPriority.Normal
    Private mResponsePattern As String = ""
    Private mWaitUntilTimeout As Boolean
    Private mAbsoluteTimeout As Integer
    Private mCloseOnTerminate As Boolean
    Private mDontTryBaud As Boolean

    Public Event GetProgress(ByVal sender As Object, ByVal e As CommCommandProgressEventArgs)

    Public Sub New(ByVal CommPort As CommPort, ByVal Name As String, ByVal Value As String)
        mCommPort = CommPort
        mName = Name
        mValue = Value
    End Sub

    Public Sub New(ByVal CommPort As CommPort, ByVal Name As String, ByVal Value As String, ByVal TimeOut As Integer, ByVal Priority As CommPriority, ByVal ResponsePattern As String)
        Me.New(CommPort, Name, Value)
        mTimeOut = TimeOut
        mPriority = Priority
        mResponsePattern = ResponsePattern
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Public Property Value() As String
        Get
            Return mValue
        End Get
        Set(ByVal value As String)
            mValue = value
        End Set
    End Property

    ''' <summary>
    ''' Milliseconds allowed without new data from the instrument; each received chunk restarts it.
    ''' </summary>
    Public Property TimeOut() As Integer
        Get
            Return mTimeOut
        End Get
        Set(ByVal value As Integer)
            mTimeOut = value
        End Set
    End Property

    ''' <summary>
    ''' Milliseconds allowed for the whole reply, however it arrives; 0 sets no limit.
    ''' </summary>
    Public Property AbsoluteTimeout() As Integer
        Get
            Return mAbsoluteTimeout
        End Get
        Set(ByVal value As Integer)
            mAbsoluteTimeout = value
        End Set
    End Property

    Public Property Priority() As CommPriority
        Get
            Return mPriority
        End Get
        Set(ByVal value As CommPriority)
            mPriority = value
        End Set
    End Property

    ''' <summary>
    ''' Regular expression that a complete reply matches; empty means no reply is awaited.
    ''' </summary>
    Public Property ResponsePattern() As String
        Get
            Return mResponsePattern
        End Get
        Set(ByVal value As String)
            mResponsePattern = value
        End Set
    End Property

    ''' <summary>
    ''' True reads until the instrument stays silent for TimeOut and matches the pattern on all
    ''' that came, for replies whose first part would already match.
    ''' </summary>
    Public Property WaitUntilTimeout() As Boolean
        Get
            Return mWaitUntilTimeout
        End Get
        Set(ByVal value As Boolean)
            mWaitUntilTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' True closes the port when the command ends.
    ''' </summary>
    Public Property CloseOnTerminate() As Boolean
        Get
            Return mCloseOnTerminate
        End Get
        Set(ByVal value As Boolean)
            mCloseOnTerminate = value
        End Set
    End Property

    ''' <summary>
    ''' True keeps a command from switching the link to a higher baud rate.
    ''' </summary>
    Public Property Dont_TryBaud() As Boolean
        Get
            Return mDontTryBaud
        End Get
        Set(ByVal value As Boolean)
            mDontTryBaud = value
        End Set
    End Property

    Public ReadOnly Property Done() As Boolean
        Get
            Return m_Done
        End Get
    End Property

    ''' <summary>
    ''' The reply (485 address taken off) once it matched; "" otherwise.
    ''' </summary>
    Public ReadOnly Property Response() As String
        Get
            Return mResponse
        End Get
    End Property

    Public ReadOnly Property LastException() As CommCommandException
        Get
            If mException Is Nothing Then Return New CommCommandException(CommCommandException.Errors.NoError)
            Return mException
        End Get
    End Property

    Public Sub Start(ByVal TimeOut As Integer)
        mTimeOut = TimeOut
        Start()
    End Sub

    Public Sub StartAndWaitTimeOut()
        Start()
        Do Until m_Done
            System.Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Commands on every port run one at a time; AlreadyInUse is True meanwhile.
    ''' </summary>
    Public Overridable Sub Start()
        m_Done = False
        mResponse = ""
        mException = Nothing
        SyncLock mGate
            CommPort.AlreadyInUse = True
            Try
                Execute()
            Catch ex As Exception
                mCommPort.InsertDatalog(mName & ": " & ex.Message & vbCrLf)
                mException = New CommCommandException(CommCommandException.Errors.ScaleNotResponding)
            Finally
                If mCloseOnTerminate Then mCommPort.Close()
                CommPort.AlreadyInUse = False
            End Try
        End SyncLock
        m_Done = True
    End Sub

    Private Sub Execute()
        If Not mCommPort.IsOpen Then mCommPort.Open()
        If Not mCommPort.IsOpen Then
            mException = New CommCommandException(CommCommandException.Errors.ScaleNotResponding)
            Return
        End If
        If mValue <> "" Then
            ' What is left of an earlier reply is dropped so that it is not taken for this one.
            Do While mCommPort.Read() <> ""
            Loop
            If Not mCommPort.Write(Me) Then
                mException = New CommCommandException(CommCommandException.Errors.ScaleNotResponding)
                Return
            End If
        End If
        If mResponsePattern = "" Then Return

        Dim rx As New Regex(mResponsePattern)
        Dim received As New StringBuilder
        Dim total As Stopwatch = Stopwatch.StartNew()
        Dim idle As Stopwatch = Stopwatch.StartNew()
        Do
            Dim chunk As String = mCommPort.Read()
            If chunk <> "" Then
                received.Append(chunk)
                idle.Restart()
                If Not mWaitUntilTimeout AndAlso Conclude(rx, received.ToString(), False) Then Return
            End If
            If idle.ElapsedMilliseconds > mTimeOut OrElse (mAbsoluteTimeout > 0 AndAlso total.ElapsedMilliseconds > mAbsoluteTimeout) Then
                If Not Conclude(rx, received.ToString(), True) Then OnTimeout()
                Return
            End If
            System.Threading.Thread.Sleep(5)
        Loop
    End Sub

    ''' <summary>
    ''' True when the reply is complete: it matched the pattern, or it is an ERRnn answer. A partial
    ''' reply waits for more unless the time is over.
    ''' </summary>
    Private Function Conclude(ByVal rx As Regex, ByVal reply As String, ByVal final As Boolean) As Boolean
        Dim port As SerialPort = TryCast(mCommPort, SerialPort)
        If port IsNot Nothing AndAlso port.Port232.Remove485Address AndAlso port.Port232.Address485 >= 0 AndAlso reply.Length >= 2 Then
            reply = reply.Substring(2)
        End If
        Dim m As Match = rx.Match(reply)
        If m.Success Then
            mResponse = reply
            Try
                OnValidate(New CommCommandValidateEventArgs(m))
            Catch ex As Exception
                mResponse = ""
                mException = New CommCommandException(CInt(CommCommandExceptionType.ERR02))
            End Try
            Return True
        End If
        Dim err As Match = mErrorPattern.Match(reply)
        If err.Success AndAlso (final OrElse reply.IndexOf(vbLf, err.Index) >= 0 OrElse reply.IndexOf(vbCr, err.Index) >= 0) Then
            mException = New CommCommandException(CInt(err.Groups("n").Value))
            Return True
        End If
        Return False
    End Function

    Protected Overridable Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
    End Sub

    Protected Overridable Sub OnProgress(ByVal e As CommCommandProgressEventArgs)
        RaiseEvent GetProgress(Me, e)
    End Sub

    ''' <summary>
    ''' Called when no reply came in time; a number already set by the caller stays.
    ''' </summary>
    Protected Overridable Sub OnTimeout()
        If mException Is Nothing OrElse mException.Number = 0 Then
            mException = New CommCommandException(CommCommandException.Errors.ScaleNotResponding)
        End If
        mCommPort.InsertDatalog(mName & ": TIME-OUT" & vbCrLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
