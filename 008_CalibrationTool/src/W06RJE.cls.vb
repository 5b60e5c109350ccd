' Implements a master-side serial protocol for an instrument: framed requests with a packet id,
' device address, job code, comma-separated parameters and an XOR checksum, answered by ACK/NAK
' and a framed reply. Requests leave either synchronously through TxAndWaitOk, which blocks while
' pumping UI messages, or periodically from a tick timer that repeats one job code and passes each
' good reply to a callback. The serial reception handler advances M_ProtocolState through a small
' state machine shared with both senders. Two timeout timers escalate a missed ACK or reply first
' to an interrupted connection and, after ten seconds, to a closed one.
Imports System.Threading

Public Class W06RJE
    Public Const CALPOINT_MAX As Integer = 8
    Public Const CHANNEL_COUNT_MAX As Integer = 16
    Public Const CHANNEL_COUNT_UBOUND As Integer = 15
    ''' <summary>
    ''' Tick period in ms between activation strings sent by the tick handler; the first tick after
    ''' ActivateProtocol fires after 1 ms.
    ''' </summary>
    Public Const INTERVAL_ACTIVATING_PROTOCOL As Integer = 50
    'Ternary weighting default value
    Private Const INTERVAL_WEIGHT_DFLT_MS As Integer = 250
    ''' <summary>
    ''' Error code a reply must carry in its header to be accepted; any other code sets the Fault
    ''' state.
    ''' </summary>
    Public Const OK As String = "00"

#Region " Public: Data types and constants"
    ''' <summary>
    ''' String job codes placed after the packet head; codes ending in '?' are read queries, and
    ''' TxAndWaitOk treats every other code as a write.
    ''' </summary>
    Public Class JobCode
        '
        ' Job codes:
        '
        'A frame without a job code returns the hw version of the connected device
        Public Const VERSION As String = "VERSION"
        'Lists the status of the optional cards mounted on the instrument
        Public Const HW_INFO As String = "HWINFO"
        '4 digits mode
        Public Const HIRES As String = "HIRES"
        'Timeout between requests and answers from the instrument
        Public Const TIMEOUT As String = "TIMEOUT"
        'Enable the instrument to use (through get/set zone values) the digital cell
        Public Const DIGITALCELL_BRAND As String = "DCBRAND"
        Public Const USE_ZONE_G As String = "USEZONE"
        Public Const TRIM_FILTER As String = "TRIM"
        Public Const SAVE As String = "SAVE"
        Public Const W_DEFAULT As String = "DEFAULT"
        Public Const QUIT As String = "QUIT"
        Public Const RATE As String = "RATE"
        Public Const GAIN As String = "GAIN"
        Public Const CAL_ZONE_G As String = "CALZONE"
        Public Const SELECT_PLATFORM As String = "PL"
        Public Const PLATFORMS_NUMBER_MAX As String = "MAXPLNUM"
        Public Const PLATFORMS_NUMBER As String = "PLNUM"
        Public Const CHANNELS_NUMBER As String = "CHNUM"
        Public Const CHANNELS_TYPE As String = "CHTYPE"
        Public Const CHANNELS_TYPE_ANALOG As Integer = 0
        Public Const CHANNELS_TYPE_DIGITAL As Integer = 1
        Public Const UNIT_OF_MEASURE As String = "UM"
        Public Const DECIMAL_POSITION As String = "DECPOS"
        Public Const MULTIRANGE As String = "MULRANGE"
        Public Const MULTIRANGE_DISABLED As String = "0"
        Public Const MULTIRANGE_INTERVAL As String = "1"
        Public Const MULTIRANGE_STANDARD As String = "2"
        Public Const RANGE As String = "RANGE"
        Public Const WEIGHT As String = "WEIGHT?"
        Public Const FILTERED As String = "FILTERED?"
        Public Const FILTERED_CHANNEL As String = "CHFILTERED?"
        ''' <summary>
        ''' Status flags; each value is a single bit, so several can be tested in one status word
        ''' with And.
        ''' </summary>
        Public Const WEIGHTSTATUS_FILTERFULL As Integer = 65536
        Public Const WEIGHTSTATUS_SUPERFILTERFULL As Integer = 131072
        Public Const WEIGHTSTATUS_CALIBRATED As Integer = 256
        Public Const WEIGHTSTATUS_MOTION As Integer = 512
        Public Const WEIGHTSTATUS_ZERO As Integer = 1024
        Public Const WEIGHTSTATUS_TARELOCK As Integer = 2048
        Public Const WEIGHTSTATUS_PEAK As Integer = 1
        Public Const WEIGHTSTATUS_DUAL As Integer = 2
        Public Const WEIGHTSTATUS_OVERLOAD As Integer = 4
        Public Const WEIGHTSTATUS_ERROR As Integer = 8
        Public Const CALINIT As String = "CALINIT"
        Public Const CALZERO As String = "CALZERO"
        Public Const CALZEROMOD As String = "CALZEROMOD"
        Public Const CALLOAD As String = "CALLOAD"
        Public Const CALPOINT As String = "CALPOINT"
        Public Const CALEND As String = "CALEND"
        Public Const CALCANC As String = "CALCANC"
        Public Const EQUINIT As String = "EQUINIT"
        Public Const EQUZERO As String = "EQUZERO"
        Public Const EQULOAD As String = "EQULOAD"
        Public Const EQUEND As String = "EQUEND"
        Public Const EQUCANC As String = "EQUCANC"
        Public Const EQUCOEFF As String = "EQUCOEFF"
    End Class
    ''' <summary>
    ''' ASCII control characters that delimit frames and carry the single-character ACK/NAK
    ''' handshake.
    ''' </summary>
    Private Class CtrlCh
        Public Const STX As Char = Chr(2)
        Public Const ETX As Char = Chr(3)
        Public Const ACK As Char = Chr(6)
        Public Const LF As Char = Chr(10)
        Public Const CR As Char = Chr(13)
        Public Const NAK As Char = Chr(21)
    End Class
    Private Class TimeOut
        ''' <summary>
        ''' Milliseconds an interrupted connection may last before the termination timer closes the
        ''' port.
        ''' </summary>
        Public Const Ultimatum As Integer = 10000
    End Class
    Public Enum ConnectionState
        Disconnected
        TryConnecting
        Connected
        Interrupted
    End Enum

    Public Enum PlatformType
        Analog
        Digital
    End Enum

    ''' <summary>
    ''' Transmission phase; PreparingTx, WaitingForAck and WaitingForData count as an exchange in
    ''' progress and block new sends.
    ''' </summary>
    Protected Enum ProtocolState
        Idle
        Activating
        PreparingTx
        WaitingForAck
        WaitingForData
        TimeOut
        RxOk
        Fault
        Closing
        'This shouldn't be a status but, I need to destroy the instance of the serial port object
        PortClosed
    End Enum

#End Region

#Region "Public Events"
    Public Event OnConnectionInterrupted()
    Public Event OnConnectionRestored()
    Public Event OnConnectionAborted()
#End Region

#Region "Protected variables"
    Protected M_theForm As CaToolForm
    Protected M_ConnectionState As ConnectionState
    Protected M_ProtocolState As ProtocolState
    Protected M_ActivationCounter As Integer
    Protected M_ActivationString As String
    Protected M_IsCommunicationInterrupted As Boolean
    Protected M_IsCommunicationRestored As Boolean
    Protected M_IsCommunicationTerminated As Boolean
    Protected M_RxString As String
    Protected M_RxDataLast As String
    Protected M_RxAnswer() As String
    Protected M_LastErrorCode As String
    Protected M_RxOk As Boolean
    Protected M_TxString As String
    Protected M_CntRetry As Byte
    Protected Const MAX_RETRY As Byte = 3
    ''' <summary>
    ''' Shared by all instances, so consecutive frames from any instance get successive ids.
    ''' </summary>
    Protected Shared S_PacketIdCnt As Byte = 0
    Protected M_DeviceAddress As String
    Protected M_RxCallback As RxDataDelegate
    Protected M_StopAfterAnswerOk As Boolean
    Protected M_RawPreambleOnTick As String
    Protected M_JobCodeOnTick As String
    Protected M_JobCodeOnTickCallBack As RxDataDelegate
    Protected M_RxIgnore As Boolean
    ''' <summary>
    ''' Set by TxAndWaitOk whenever a non-query job code is sent; it is never cleared here.
    ''' </summary>
    Protected M_WritingDone As Boolean

    Protected M_MsTimeoutAck As Integer
    Protected M_MsTimeoutData As Integer
#End Region

#Region " Protected properties"
    Protected WithEvents M_SmartSerialPort As SmartSerialPort
    ''' <summary>
    ''' The tick timer drives both the activation sequence and periodic requests, depending on
    ''' M_ProtocolState.
    ''' </summary>
    Protected WithEvents M_TimerTick As System.Timers.Timer
    Protected WithEvents M_TimeOutInterruption As System.Timers.Timer
    Protected WithEvents M_TimeOutTermination As System.Timers.Timer
#End Region

#Region "Constructor and destructor"
    ''' <summary>
    ''' All three timers use the form as SynchronizingObject, so their Elapsed handlers run on the
    ''' form's thread, the same thread that the DoEvents wait loops pump.
    ''' </summary>
    Private Sub Constructor(ByVal theForm As CaToolForm, ByVal DeviceAddress As String)
        M_theForm = theForm
        M_TimerTick = New System.Timers.Timer()
        M_TimerTick.SynchronizingObject = theForm
        M_TimeOutInterruption = New System.Timers.Timer()
        M_TimeOutInterruption.SynchronizingObject = theForm
        M_TimeOutTermination = New System.Timers.Timer()
        M_TimeOutTermination.SynchronizingObject = theForm
        M_SmartSerialPort = New SmartSerialPort()
        M_ConnectionState = ConnectionState.Disconnected
        M_DeviceAddress = DeviceAddress

        'Read parameters from configuration
        M_MsTimeoutAck = theForm.m_Config.Options.TimeoutMsOnAck
        M_MsTimeoutData = theForm.m_Config.Options.TimeoutMsOnData

    End Sub

    Public Sub New(ByVal theForm As CaToolForm, ByVal DeviceAddress As String)
        Constructor(theForm, DeviceAddress)
    End Sub

    Public Sub New()
        ' Uses the form's shared instance and an empty device address; ActivateProtocol or the
        ' DeviceAddress property can set the address later.
        Constructor(My.Forms.CaToolForm.theForm, "")
    End Sub

#End Region

#Region "Public read only properties"

    Public ReadOnly Property IsActivating() As Boolean
        Get
            Return (M_ProtocolState = ProtocolState.Activating)
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return (M_ConnectionState = ConnectionState.Connected)
        End Get
    End Property

    Public ReadOnly Property IsInterrupted()
        Get
            Return M_IsCommunicationInterrupted
        End Get
    End Property

    ''' <summary>
    ''' Read-and-clear: returns True once after a connection is restored, then False until the next
    ''' restoration.
    ''' </summary>
    Public ReadOnly Property IsRestored()
        Get
            Dim aBool As Object
            aBool = M_IsCommunicationRestored
            M_IsCommunicationRestored = False
            Return aBool
        End Get
    End Property

    ''' <summary>
    ''' Read-and-clear like IsRestored; set by the termination timer and by a failed periodic send.
    ''' </summary>
    Public ReadOnly Property IsTerminated()
        Get
            Dim aBool As Object
            aBool = M_IsCommunicationTerminated
            M_IsCommunicationTerminated = False
            Return aBool
        End Get
    End Property

#End Region

#Region "Public functions"
    ''' <summary>
    ''' The default empty address replaces any address stored earlier. Activation strings are
    ''' written raw, without STX, checksum or ETX; with Count = 3 they go out at about 1, 51 and 101
    ''' ms, and the fourth tick disables the timer and moves to Idle. Periodic requests therefore
    ''' need PeriodicRequestStart or StartTick afterwards.
    ''' </summary>
    Public Sub ActivateProtocol(Optional ByVal DeviceAddress As String = "", Optional ByVal Count As Integer = 3)

        'Store device address
        M_DeviceAddress = DeviceAddress
        M_ActivationString = M_DeviceAddress & "WRJE" & CtrlCh.CR
        M_ActivationCounter = Count

        'Start the activation procedure
        M_TimerTick.Enabled = False
        M_ProtocolState = ProtocolState.Activating
        M_ConnectionState = ConnectionState.TryConnecting

        'Start periodic Tick
        M_TimerTick.Interval = 1
        M_TimerTick.Enabled = True
    End Sub

    ''' <summary>
    ''' Does not wait for an exchange in progress; the tick handler itself skips ticks while one is
    ''' running. With StopAfterAnswerOk the reception handler stops the timer after the first good
    ''' reply, giving a one-shot request.
    ''' </summary>
    Public Sub PeriodicRequestStart(ByVal JobCode As String, ByVal RxDelegate As RxDataDelegate, Optional ByVal RawPreamble As String = Nothing, Optional ByVal Interval As Integer = INTERVAL_WEIGHT_DFLT_MS, Optional ByVal StopAfterAnswerOk As Boolean = False)
        M_RawPreambleOnTick = RawPreamble
        M_JobCodeOnTick = JobCode
        M_JobCodeOnTickCallBack = RxDelegate
        M_TimerTick.Interval = Interval
        M_TimerTick.Enabled = True
        M_StopAfterAnswerOk = StopAfterAnswerOk
    End Sub

    ''' <summary>
    ''' Waits for the current exchange before disabling the timer and dropping the callback, so its
    ''' reply is still delivered.
    ''' </summary>
    Public Sub PeriodicRequestStop()
        While IsCommunicationInProgress()
            System.Threading.Thread.Sleep(10)
            My.Application.DoEvents()
        End While
        M_TimerTick.Enabled = False
        M_JobCodeOnTickCallBack = Nothing
    End Sub

    ''' <summary>
    ''' Like PeriodicRequestStop, but keeps the job code and callback so PeriodicRequestResume
    ''' continues the same request.
    ''' </summary>
    Public Sub PeriodicRequestSuspend()
        While IsCommunicationInProgress()
            System.Threading.Thread.Sleep(10)
            My.Application.DoEvents()
        End While
        M_TimerTick.Enabled = False
    End Sub

    Public Sub PeriodicRequestResume()
        M_TimerTick.Enabled = True
    End Sub

    Public Function Open(ByVal SerialPortName As String, ByVal BaudRate As Integer) As Boolean
        'Open serial port
        M_ProtocolState = ProtocolState.Idle
        Return M_SmartSerialPort.Open(SerialPortName, BaudRate)
    End Function

    ''' <summary>
    ''' Ignores further input and disables all timers. The PortClosed state makes the tick handler
    ''' exit and single-parameter TxAndWaitOk refuse to send until Open sets Idle again.
    ''' </summary>
    Public Sub Reset()
        'Reset communication protocol
        M_RxIgnore = True
        M_RxCallback = Nothing
        M_TimerTick.Enabled = False
        M_JobCodeOnTickCallBack = Nothing
        M_TimeOutInterruption.Enabled = False
        M_TimeOutTermination.Enabled = False
        M_ProtocolState = ProtocolState.PortClosed
        M_ConnectionState = ConnectionState.Disconnected

    End Sub

    ''' <summary>
    ''' QUIT is sent only when connected, with the in-progress wait bypassed because the exchange
    ''' being abandoned would otherwise block it. The 100 ms message-pumping pause lets the device
    ''' act on QUIT before the port is closed. Reset runs even if closing throws.
    ''' </summary>
    Public Sub Close(Optional ByVal SendQuit As Boolean = True)
        Try
            If (M_ConnectionState = ConnectionState.Connected) Then
                'Drop any pending transmission
                M_SmartSerialPort.DiscardOutBuffer()
                'Terminate the data communication transmitting a "Quit" command
                M_ProtocolState = ProtocolState.Closing
                If (SendQuit) Then
                    AddTailAndTx(GetPacketHead("QUIT"), False)
                    M_SmartSerialPort.WaitForWriteEnd()
                End If
                ' Go-on only when instr have extinguished remote leds and display
                Dim w As Integer
                w = My.Computer.Clock.TickCount
                While (My.Computer.Clock.TickCount - w < 100)
                    System.Threading.Thread.Sleep(10)
                    My.Application.DoEvents()
                End While
            End If
            M_SmartSerialPort.Close()

            M_ConnectionState = ConnectionState.Disconnected
        Catch ex As Exception
            ReportException(ex, "in W06RJE.Close()")
        End Try
        Reset()

    End Sub

    Public Property DeviceAddress() As String
        Get
            Return M_DeviceAddress
        End Get
        Set(ByVal Value As String)
            M_DeviceAddress = Value
        End Set
    End Property

    Public ReadOnly Property LastErrorCode()
        Get
            Return M_LastErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Re-enables the tick with its previous interval, job code and callback.
    ''' </summary>
    Public Sub StartTick()
        If Not M_TimerTick Is Nothing Then M_TimerTick.Enabled = True
    End Sub

    ''' <summary>
    ''' Disables the timer first so no new periodic request starts, then waits for the exchange
    ''' already on the line to finish.
    ''' </summary>
    Public Sub StopTick()
        If Not M_TimerTick Is Nothing Then
            M_TimerTick.Enabled = False
            While IsCommunicationInProgress()
                System.Threading.Thread.Sleep(10)
                My.Application.DoEvents()
            End While
        End If
    End Sub

    Protected Function IsTickActive() As Boolean
        If M_TimerTick Is Nothing Then
            Return False
        Else
            Return M_TimerTick.Enabled
        End If
    End Function

    ''' <summary>
    ''' Suspends the tick so its periodic requests cannot interleave with this one, and restores it
    ''' only on the normal path. Completion is detected by leaving the in-progress states: RxOk
    ''' gives True and resets to Idle, while Fault, TimeOut or Idle give False. If an exception is
    ''' thrown the function returns False.
    ''' </summary>
    Protected Function TxAndWaitOk(ByVal JobCodeStr As String, ByVal Params() As String) As Boolean
        Dim tickWasActive As Boolean = IsTickActive()
        Dim p As String
        StopTick()
        Try
            'Prepare
            M_RxAnswer = Nothing
            M_RxCallback = Nothing

            'If JobCodeStr doesn't end with a '?' at the end then the parameters are written
            If Not JobCodeStr.EndsWith("?") Then M_WritingDone = True

            'Build job code string with parameters (if any)
            If Not Params Is Nothing Then
                ' Parameters end at the first empty string, e.g. "GAIN" with {"2", "", "5"}
                ' becomes "GAIN,2".
                For Each p In Params
                    If p = String.Empty Then
                        Exit For
                    Else
                        JobCodeStr &= "," & p
                    End If
                Next p
            End If

            'Send packet...
            M_RxIgnore = False
            AddTailAndTx(GetPacketHead(JobCodeStr))

            'Wait until "communication in progress" boolean is FALSE
            While IsCommunicationInProgress()
                System.Threading.Thread.Sleep(10)
                My.Application.DoEvents()
            End While

            'let's save the return value
            If M_ProtocolState = ProtocolState.RxOk Then
                TxAndWaitOk = True
                M_ProtocolState = ProtocolState.Idle
            Else
                TxAndWaitOk = False
            End If

            If tickWasActive Then StartTick()

        Catch excp As Exception

        End Try
    End Function

    ''' <summary>
    ''' A send is refused once Reset has set PortClosed. The single-parameter form also serves
    ''' parameterless requests, since an empty Param1 adds nothing.
    ''' </summary>
    Public Function TxAndWaitOk(ByVal JobCodeStr As String, ByVal Param1 As String) As Boolean
        Dim Params(0) As String
        If Not M_ProtocolState = ProtocolState.PortClosed Then
            Params(0) = Param1
            TxAndWaitOk = TxAndWaitOk(JobCodeStr, Params)

        Else
            ReportMessage("TxAndWaitOk() found (M_ProtocolState = ProtocolState.PortClosed)")
            TxAndWaitOk = False
        End If
    End Function

    Public Function TxAndWaitOk(ByVal JobCodeStr As String, ByVal Param1 As String, ByVal Param2 As String) As Boolean
        Dim Params(1) As String
        Params(0) = Param1
        Params(1) = Param2
        Return TxAndWaitOk(JobCodeStr, Params)
    End Function

    Public Function TxAndWaitOk(ByVal JobCodeStr As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As String) As Boolean
        Dim Params(2) As String
        Params(0) = Param1
        Params(1) = Param2
        Params(2) = Param3
        Return TxAndWaitOk(JobCodeStr, Params)
    End Function

    Public Function TxAndWaitOk(ByVal JobCodeStr As String) As Boolean
        Return TxAndWaitOk(JobCodeStr, String.Empty)
    End Function

    ''' <summary>
    ''' Raw strings get no frame or checksum, so replies to them are ignored until the next framed
    ''' send clears M_RxIgnore. Returns False when the port is not open.
    ''' </summary>
    Public Function TxRaw(ByVal TxString As String) As Boolean
        M_RxIgnore = True
        If M_SmartSerialPort.IsOpen() Then
            M_SmartSerialPort.DiscardOutBuffer()
            Return M_SmartSerialPort.Write(TxString)
        End If
    End Function

    ''' <summary>
    ''' Index 0 holds the reply header (STX, address, packet id, error code), so the first data
    ''' field is at index 1; a missing answer or an out-of-range index gives "".
    ''' </summary>
    Public Function GetAnswer(Optional ByVal Index As Integer = 1) As String
        Try
            Return M_RxAnswer(Index)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Read-and-clear: each value is returned once.
    ''' </summary>
    Public Function GetLastRxData() As String
        GetLastRxData = M_RxDataLast
        M_RxDataLast = String.Empty
    End Function

    ''' <summary>
    ''' Resets the retry count, so each new frame is allowed MAX_RETRY transmissions.
    ''' </summary>
    Private Function TxStart(ByVal TxString As String) As Boolean
        M_TxString = TxString
        M_CntRetry = 0
        Return Tx()
    End Function

    ''' <summary>
    ''' With MAX_RETRY = 3 the frame is sent at most three times: TxStart sets the count to 0, each
    ''' send raises it to 1, 2, 3, and a further NAK finds 3 and returns False. Each send restarts
    ''' the ACK timeout.
    ''' </summary>
    Private Function Tx() As Boolean
        If (M_CntRetry = MAX_RETRY) Then
            'All retry have been unsuccesful
            'we must abort communication sending the upper layer a connection interrupted event
            M_TimeOutInterruption.Enabled = False
            Tx = False
        Else
            M_CntRetry += 1

            StartTimeOut(M_MsTimeoutAck)

            M_ProtocolState = ProtocolState.WaitingForAck
            Tx = M_SmartSerialPort.Write(M_TxString)

        End If
    End Function

    ''' <summary>
    ''' Single-character ACK/NAK replies to the device, sent without state change or timeout.
    ''' </summary>
    Private Function Tx(ByVal theChar As Char) As Boolean
        Return M_SmartSerialPort.Write(theChar)
    End Function

    ''' <summary>
    ''' The m_OldPacketID option selects whether the packet id precedes or follows the device
    ''' address; the reception handler reads the error code at a matching offset.
    ''' </summary>
    Private Function GetPacketHead(ByVal JobCodeStr As String) As String
        'Return the start of a communication packet
        If M_theForm.m_OldPacketID Then
            Return CtrlCh.STX & GetNextPacketId() & M_DeviceAddress & JobCodeStr
        Else
            Return CtrlCh.STX & M_DeviceAddress & GetNextPacketId() & JobCodeStr
        End If
    End Function

    ''' <summary>
    ''' The checksum covers everything before it, including the leading STX.
    ''' </summary>
    Protected Function AddTailCRC(ByVal InputStr As String) As String
        'Return the input string terminated with a correct CRC
        Dim s As String = InputStr & GetCRC(InputStr) & CtrlCh.ETX
        Return (s)
    End Function

    ''' <summary>
    ''' The checksum is added before waiting, so only the send itself is delayed by an exchange in
    ''' progress.
    ''' </summary>
    Private Function AddTailAndTx(ByVal TxStr As String, Optional ByVal WaitIfCommInProgress As Boolean = True) As Boolean
        'Prepare for reception
        M_RxIgnore = False

        'Calculate Crc and add tail control char
        TxStr = AddTailCRC(TxStr)

        'Wait until we can send
        If (WaitIfCommInProgress) Then
            While IsCommunicationInProgress()
                System.Threading.Thread.Sleep(10)
                My.Application.DoEvents()
            End While
        End If

        'Tx request
        Return TxStart(TxStr)
    End Function

    ''' <summary>
    ''' Ids cycle through the characters '1' to '9'; the first call after load returns '1', and the
    ''' call after '9' returns '1' again.
    ''' </summary>
    Private Shared Function GetNextPacketId() As Char
        If (S_PacketIdCnt = 9) Then
            'Packet counter ranges from 1 to 9
            S_PacketIdCnt = 1
        Else
            S_PacketIdCnt += CByte(1)
        End If
        Return Chr(Asc("0") + S_PacketIdCnt)
    End Function

    ''' <summary>
    ''' XOR of all character codes in the input, given as two uppercase hex digits; for example "AB"
    ''' gives &amp;H41 Xor &amp;H42 = 3, returned as "03".
    ''' </summary>
    Private Shared Function GetCRC(ByVal InputStr As String) As String
        Dim i As Integer
        Dim checksum As Byte
        checksum = 0
        For i = 0 To InputStr.Length - 1
            checksum = checksum Xor Asc(InputStr.Chars(i))

        Next i

        Return Hex(checksum).PadLeft(2, "0")

    End Function

    ''' <summary>
    ''' Received frames are buffered without ETX, so the last two characters are the checksum and
    ''' the rest, STX included, is what it was computed over.
    ''' </summary>
    Protected Shared Function IsOkCRC(ByVal InputStr As String) As Boolean
        Dim crc As String
        'Frames always begin with a <STX>
        If Not InputStr.StartsWith(CtrlCh.STX) Then Return False
        crc = GetCRC(InputStr.Substring(0, InputStr.Length - 2))
        Return InputStr.EndsWith(crc)
    End Function

    Private Sub StartTimeOut(ByVal Interval As Integer)
        'Start a time-out timer object
        M_TimeOutInterruption.Stop()
        M_TimeOutInterruption.Interval = Interval
        M_TimeOutInterruption.Start()
    End Sub

#End Region

#Region "Event catchers and delegates"

    'Serial port reception
    Private Sub M_SerialPort_OnRx(ByVal aChar As Char) Handles M_SmartSerialPort.OnRx
        Dim OnDataHandler As RxDataDelegate
        Dim NewJobCode As String
        ' Input that arrives after a raw send or a Reset is dropped here, before any buffering.
        If M_RxIgnore Then Exit Sub

        Select Case aChar
            ' STX restarts the buffer, discarding any partial frame received before it.
            Case CtrlCh.STX : M_RxString = CtrlCh.STX
            'Control char requests
            Case CtrlCh.ACK
                ' An ACK outside WaitingForAck is ignored. A valid ACK switches the timeout to the
                ' reply deadline, and it is the only point where the connection becomes Connected
                ' or is restored from Interrupted.
                If M_ProtocolState = ProtocolState.WaitingForAck Then
                    'ActivityLed ON
                    M_ProtocolState = ProtocolState.WaitingForData
                    StartTimeOut(M_MsTimeoutData)

                    If M_ConnectionState = ConnectionState.Interrupted Then
                        'If connection was interrupted, it is restored
                        M_TimeOutTermination.Enabled = False
                        RaiseEvent OnConnectionRestored()
                        M_IsCommunicationInterrupted = False
                        M_IsCommunicationRestored = True

                    End If
                    M_ConnectionState = ConnectionState.Connected

                End If

            Case CtrlCh.NAK

                ' NAK triggers a retransmission of the same frame; once the retries are used up
                ' the exchange ends in Fault, which stops the wait loops.
                If M_ProtocolState = ProtocolState.WaitingForAck Then
                    If Not M_theForm Is Nothing Then M_theForm.ShowMessage("_Error received NAK!", "", False, -1)
                    If Not Tx() Then
                        M_ProtocolState = ProtocolState.Fault
                    End If
                End If


            Case CtrlCh.ETX
                'Is the CRC ok?
                If IsOkCRC(M_RxString) Then
                    'Tx ACK and parse
                    Tx(CtrlCh.ACK)
                    ' Drops the two checksum characters so the last field split on commas holds
                    ' only data.
                    M_RxString = M_RxString.Substring(0, M_RxString.Length - 2)
                    Dim rx() As String = Split(M_RxString, ",")

                    Select Case M_ProtocolState
                        ' A complete frame before the ACK is acknowledged but treated as stale;
                        ' Idle ends the current exchange without a result.
                        Case ProtocolState.WaitingForAck
                            'Discard reception preceding the activation
                            M_ProtocolState = ProtocolState.Idle
                        Case ProtocolState.WaitingForData
                            ' Assumes a two-character device address right after STX. With the new
                            ' layout, STX & "01" & "5" & "00" gives address "01" and error code
                            ' "00" at offset 4.
                            Dim dda As String = rx(0).Substring(1, 2)
                            If dda <> M_DeviceAddress Then ReportMessage("M_SerialPort_OnRx() received an invalid device address: " & dda & ", vs. expected: " & M_DeviceAddress)
                            If M_theForm.m_OldPacketID Then
                                M_LastErrorCode = rx(0).Substring(3, 2)
                            Else
                                M_LastErrorCode = rx(0).Substring(4, 2)
                            End If

                            'Error code cecking
                            If M_LastErrorCode = OK Then
                                'Reception is correct
                                M_ProtocolState = ProtocolState.RxOk
                                M_RxAnswer = rx

                                If Not M_RxCallback Is Nothing Then

                                    ' The state is already RxOk here, so PeriodicRequestStop
                                    ' returns at once instead of waiting.
                                    If (M_StopAfterAnswerOk) Then
                                        PeriodicRequestStop()
                                    End If

                                    OnDataHandler = DirectCast(M_RxCallback, RxDataDelegate)
                                    ' The callback gets the full split reply; a non-Nothing return
                                    ' replaces the job code of the following periodic requests.
                                    NewJobCode = OnDataHandler(rx)

                                    If Not NewJobCode Is Nothing Then
                                        'Change of jobcode requested by the callback
                                        M_JobCodeOnTick = NewJobCode

                                    End If
                                End If

                            Else
                                'An error code has been returned
                                M_ProtocolState = ProtocolState.Fault

                            End If
                    End Select
                Else
                    'CRC is not ok
                    M_ProtocolState = ProtocolState.Fault
                    Tx(CtrlCh.NAK)     'Notify device of mismatch
                    If Not M_theForm Is Nothing Then M_theForm.ShowMessage("_Error invalid CRC!", "", False, -1)
                End If

                ' Every complete frame, good or bad, cancels both timeouts and clears the buffer
                ' for the next one.
                M_TimeOutInterruption.Enabled = False
                M_TimeOutTermination.Enabled = False
                M_RxString = String.Empty

            Case Else
                'Add the rx char
                M_RxString &= aChar
        End Select

    End Sub

    Protected Function IsCommunicationInProgress() As Boolean
        'Return true if a transmission is in progress
        Select Case M_ProtocolState
            Case ProtocolState.PreparingTx, ProtocolState.WaitingForAck, ProtocolState.WaitingForData
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' When a preamble is set, ticks alternate: one tick writes the raw preamble and returns True
    ''' so no job frame is sent, the next returns False and the job frame goes out. The Static flag
    ''' is kept per instance.
    ''' </summary>
    Private Function SendPreamble() As Boolean
        'The sequence and its parameter is nailed-down to SendPreamble() in the static variable CycleCounter
        'to avoid collisions with other implemetations of the function with different values of Preamble
        If M_RawPreambleOnTick Is Nothing Then
            Return False
        End If
        Static CycleCounter As Boolean = False
        If CycleCounter Then
            CycleCounter = False
            Return CycleCounter
        Else
            TxRaw(M_RawPreambleOnTick)
            CycleCounter = True
            Return CycleCounter
        End If

    End Function

#End Region

#Region "Protected Event Handlers"

    Private Sub M_TimerTick_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles M_TimerTick.Elapsed
        ' A tick can be queued before the timer is disabled; such late ticks are logged and
        ' ignored.
        If Not M_TimerTick.Enabled Then ReportMessage("M_TimerTick.Elapsed event fired when M_TimerTick.Enabled is False") : Exit Sub

        Select Case M_ProtocolState
            Case ProtocolState.PortClosed
                Exit Sub
            Case ProtocolState.Activating
                ' Each activation tick restarts the timer with the shorter activation interval and
                ' writes one raw activation string.
                If M_ActivationCounter > 0 Then
                    M_TimerTick.Enabled = False
                    M_TimerTick.Interval = INTERVAL_ACTIVATING_PROTOCOL
                    M_TimerTick.Enabled = True
                    TxRaw(M_ActivationString)

                    M_ActivationCounter -= 1
                Else
                    M_TimerTick.Enabled = False
                    M_ProtocolState = ProtocolState.Idle
                End If
            Case Else
                ' A tick arriving while an exchange is still open is skipped rather than queued,
                ' so the effective period can exceed the interval.
                If IsCommunicationInProgress() Then
                    Exit Sub
                Else

                    'Pass the same callBack got when the ticking procedure was started
                    M_RxCallback = M_JobCodeOnTickCallBack
                    If Not SendPreamble() Then
                        'Send actual job code
                        If Not AddTailAndTx(GetPacketHead(M_JobCodeOnTick)) Then
                            ' A write failure after all retries is treated as a lost connection:
                            ' state is reset, activation stops, and the terminated flag and abort
                            ' event tell the upper layer.
                            Reset() : M_ActivationCounter = 0 : M_IsCommunicationTerminated = True : RaiseEvent OnConnectionAborted()
                        End If
                    End If

                End If

        End Select

    End Sub

    Private Sub M_TimeOutInterruption_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles M_TimeOutInterruption.Elapsed
        'Called when a timeOut, for a physical transmission or reception, elapses

        If Not M_TimeOutInterruption.Enabled Then ReportMessage("M_TimeOutInterruption.Elapsed event fired when M_TimeOutInterruption.Enabled is False") : Exit Sub
        ' One-shot: disabled at once so a single missed deadline yields one timeout.
        M_TimeOutInterruption.Enabled = False

        ' Leaving the in-progress states releases any wait loop, which then sees a failed
        ' exchange.
        M_ProtocolState = ProtocolState.TimeOut

        'If we are already trying to re-connect, there's no need to do anything
        If M_ConnectionState = ConnectionState.TryConnecting Then Exit Sub

        'Raise an event to the upper level
        RaiseEvent OnConnectionInterrupted()

        ' The termination timer starts only on the first interruption, so repeated timeouts do not
        ' push the 10-second deadline back; an ACK before it elapses restores the connection.
        If M_ConnectionState = ConnectionState.Interrupted Then Exit Sub

        'Start timeOut to check if the connection is still lost after the time specified (10 secs)
        M_ConnectionState = ConnectionState.Interrupted
        M_IsCommunicationInterrupted = True
        M_TimeOutTermination.Enabled = False
        M_TimeOutTermination.Interval = TimeOut.Ultimatum
        M_TimeOutTermination.Enabled = True

    End Sub

    Private Sub M_TimeOutTermination_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles M_TimeOutTermination.Elapsed
        'Called when the connection is definitely lost, the instrument is considered disconnected
        If Not M_TimeOutTermination.Enabled Then ReportMessage("M_TimeOutTermination.Elapsed event fired when M_TimeOutTermination.Enabled is False") : Exit Sub

        M_TimeOutTermination.Enabled = False
        ' By now the connection state is Interrupted, so Close skips QUIT and closes the port
        ' before resetting.
        Close()
        M_IsCommunicationTerminated = True

    End Sub
#End Region

End Class
