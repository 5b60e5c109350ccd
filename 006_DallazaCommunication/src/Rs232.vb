' Wraps one communication channel, which can be a Win32 serial port driven through kernel32 with
' overlapped I/O, a TCP or UDP socket, or a named-pipe client to a local simulator.
' CommunicationMedia chooses the channel, and Open, Read, Write and Close each branch on it. Open
' builds the channel from the stored settings and sets mhRS to something other than -1, and the
' other members test mhRS = -1 to tell that the channel is closed. Read fills mabtRXbuf, which
' InputStream and InputStreamString expose afterwards, so callers must read before they fetch.
' Settings are saved to and loaded from XML through XmlSerializer, and every call can be traced to
' Datalog.log and to a shared FLog window.
#Region " Imports "

Imports System.Windows.Forms
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Net.Sockets
Imports System.IO.Pipes

#End Region


''' <summary>
''' This class allow fo serial and tcp\udp connection. 
''' It can be tracked using log.
''' </summary>
<Serializable()> _
Public Class Rs232


#Region "Declare"


    ''' <summary>
    ''' Open, Read, Write and Close have branches only for Com_Serial_port, Com_Socket and Com_Pipe.
    ''' With Com_Undefined or GSM, Open does nothing, Description reports "Simulator" and ToString
    ''' reports "Unknown".
    ''' </summary>
    Enum ComMedia
        Com_Undefined = 0
        Com_Serial_port = 1
        Com_Socket = 2
        Com_Pipe = 3
        GSM = 4
    End Enum

    ''**
    '*  DCB from winbase.h
    '*  Device Control Block
    ''
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure DCB
        ''' <summary>
        ''' Bits1 packs the Win32 DCB bit fields (binary mode, parity check, flow control and so on)
        ''' into one Integer. Open clears the abort-on-error, DTR-control and RTS-control bits in it
        ''' after BuildCommDCB has filled the structure.
        ''' </summary>
        Dim DCBLenght As Integer
        Dim Baudrate As Integer
        Dim Bits1 As Integer
        Dim wReserved As Short
        Dim wXonLim As Short
        Dim wXoffLim As Short
        Dim Bytesize As Byte
        Dim Parity As Byte
        Dim StopBits As Byte
        Dim XOnChar As Byte
        Dim XOffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim wReserved32 As Short
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure COMMCONFIG
        Dim dwSixze As Integer              'Specifies the size of the structure in bytes. This member must be set to sizeof(COMMCONFIG) before calling GetCommConfig.
        Dim wVersion As Short               'Specifies the structure version. This member must be set to 1 before calling GetCommConfig.
        Dim wReserved As Short              'Reserved; do not use. This member must be set to 0 before calling GetCommConfig.
        Dim dcbx As DCB                     'Device control block (DCB) structure containing the serial port configuration information. For additional information about using the DCB structure, see GetCommState.
        Dim dwProviderSubType As Integer    'Specifies the class of communications provider(e.g.,serial,parallel)
        Dim dwProviderOffset As Integer     'Specifies the provider-specific information for the communications resource.
        Dim dwProviderSize As Integer       'Specifies the size, in bytes, of the provider-specific information for the communications resource.
        Dim dwProviderData As Byte          'Byte array containing the provider-specific information for the communications resource. The provider-specific information is located starting at this member in the structure.
    End Structure

    ''*
    '* COMMTIMEOUTS from winbase.h
    '*		The time-out parameters for all read and write operations on a serial port.
    '*		Specifies the time-out values, in milliseconds,
    '*		for a communications device when doing overlapped read and write operations.
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure COMMTIMEOUTS
        '**		
        '* Maximum time between read chars.
        ' 
        Dim ReadIntervalTimeout As Integer
        '+'*
        '* Multiplier of characters. 	
        Dim ReadTotalTimeoutMultiplier As Integer
        '*
        '* Constant in milliseconds. 
        Dim ReadTotalTimeoutConstant As Integer
        '*
        '* Multiplier of characters. 
        Dim WriteIntervalMultiplier As Integer
        '*
        '* Constant in milliseconds. 
        Dim WriteTotalTimeoutCostant As Integer
    End Structure

    ''*
    '* OVERLAPPED from winbase.h
    ''
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure OVERLAPPED
        ''' <summary>
        ''' One instance, mOverlapped, is passed ByRef to every ReadFile, WriteFile and
        ''' GetOverlappedResult call. ResetOverlapped leaves hEvent at 0, so no separate event
        ''' object is involved.
        ''' </summary>
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim OffSet As Integer
        Dim OffSetHigh As Integer
        Dim hEvent As Integer
    End Structure

    ''*
    '* DCB constants from winbase.h
    ''
    Private Const ABORT_ON_ERROR_BIT As Integer = &H4000

    ''**
    '* DCB buts which control DTR 
    ''
    Private Const DTR_CONTROL_BITS As Integer = &H30

    ''**
    '* DCB buts which control RTS
    ''
    Private Const RTS_CONTROL_BITS As Integer = &H3000

    ''**
    '* Event types from winbase.h
    ''
    <Flags()> _
    Public Enum EventMasks
        ''' <summary>
        ''' These are the EV_* bits taken by SetCommMask and WaitCommEvent. Flags lets callers
        ''' combine them, for example RxChar Or StatusError = 129.
        ''' </summary>
        RxChar = 1
        RxFlag = 2
        TxBufferEmpty = 4
        ClearToSend = 8
        DataSetReady = &H10
        ReceiveLine = 32
        [Break] = 64
        StatusError = 128
        Ring = 256
    End Enum

    ''**
    '* Line status bits from winbase.h
    ''
    <Flags()> _
    Public Enum ModemStatusBit
        ''' <summary>
        ''' These are the MS_*_ON bits that GetCommModemStatus returns. ModemStatus casts the raw
        ''' value to this type, and CheckLineStatus tests one bit of it.
        ''' </summary>
        ClearToSendOn = &H10
        DataSetReadyOn = &H20
        RingIndicatorOn = &H40
        CarrierDetect = &H80
    End Enum

    ''
    '*Line control flag for EscapeCommFunction from winbase.h
    ''
    Private Enum Lines
        ''' <summary>
        ''' These are the function codes for EscapeCommFunction. The Dtr and Rts setters pass
        ''' SetDtr/ClearDtr and SetRts/ClearRts.
        ''' </summary>
        SetRts = 3
        ClearRts = 4
        SetDtr = 5
        ClearDtr = 6
        ResetDev = 7
        SetBreak = 8
        ClearBreak = 9
    End Enum


#End Region

#Region "Win32 API Declarations"


    ''*
    '* Declares required for communications from winbase.h or winspool.h
    ''
    ' In winbase.h    
    <DllImport("kernel32.dll", EntryPoint:="BuildCommDCB")> _
    Private Shared Function BuildCommDCB(ByVal lpdef As String, ByRef lpDCB As DCB) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="ClearCommError")> _
    Private Shared Function ClearCommError(ByVal hFile As Integer, ByVal lpErrors As Integer, ByVal l As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle")> _
    Private Shared Function CloseHandle(ByVal hObject As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CreateEvent")> _
    Private Shared Function CreateEvent(ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As Integer
    End Function

    ''' <summary>
    ''' Returns the raw handle as an Integer. On failure it returns -1 (INVALID_HANDLE_VALUE), which
    ''' Open tests with mhRS &lt;= 0.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateFile")> _
    Private Shared Function CreateFile(ByVal lpfilename As String, ByVal dWDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dWCreationDisposition As Integer, ByVal dwFlagAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    End Function

    <DllImport("kernel32.dll")> _
    Private Shared Function EscapeCommFunction(ByVal hFile As Integer, ByVal ifunc As Long) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="FormatMessage")> _
    Private Shared Function FormatMessage(ByVal dwFlags As Integer, ByVal lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguage As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer
    End Function

    ''' <summary>
    ''' This StringBuilder overload is the one pErr2Text calls. The buffer is filled with ANSI text,
    ''' and SetLastError keeps the failure code available.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="FormatMessageA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Private Shared Function FormatMessage _
        (ByVal dwFlags As Int32, ByVal lpSource As Int32, ByVal dwMessageId As Int32, _
         ByVal dwLanguageID As Int32, ByVal lpBuffer As StringBuilder, ByVal nSize As Int32, _
         ByVal Arguments As Int32) As Int32
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetCommModemStatus")> _
    Public Shared Function GetCommModemStatus(ByVal hFile As Integer, ByRef lpModemStatus As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetCommState")> _
    Private Shared Function GetCommState(ByVal hCommDev As Integer, ByRef lpDCB As DCB) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetCommTimeouts")> _
    Private Shared Function GetCommTimeouts(ByVal hFile As Integer, ByRef lpCommTimeout As COMMTIMEOUTS) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetLastError")> _
    Private Shared Function GetLastError() As Integer
    End Function

    ''' <summary>
    ''' With bWait = 0 this returns at once. It gives 0 while the operation is still pending, which
    ''' is why Read and Write call it in a polling loop rather than block.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetOverlappedResult")> _
    Private Shared Function GetOverlappedResult(ByVal hFile As Integer, ByRef lpOverlapped As OVERLAPPED, ByRef lpNumberofBytesTransferred As Integer, ByVal bWait As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="PurgeComm")> _
    Private Shared Function PurgeComm(ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="ReadFile")> _
    Private Shared Function ReadFile(ByVal hFile As Integer, ByVal Buffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetCommTimeouts")> _
    Private Shared Function SetCommTimeouts(ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetCommState")> _
    Private Shared Function SetCommState(ByVal hCommDev As Integer, ByRef lpDCB As DCB) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetupComm")> _
    Private Shared Function SetupComm(ByVal hFile As Integer, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetCommMask")> _
    Private Shared Function SetCommMask(ByVal hFile As Integer, ByVal lpewtmask As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WaitCommEvent")> _
    Private Shared Function WaitCommEvent(ByVal hFile As Integer, ByRef Mask As EventMasks, ByRef lOverlap As OVERLAPPED) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WaitForSingleObject")> _
    Private Shared Function WaitForSingleObject(ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WriteFile")> _
    Private Shared Function WriteFile(ByVal hFile As Integer, ByVal Buffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    End Function

    ''' <summary>
    ''' The same WriteFile entry point, taking a String. With the default Ansi marshaling the string
    ''' is converted to bytes in the system code page, one byte per character for single-byte code
    ''' pages. This is why Write(String) passes Buffer.Length as the byte count.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WriteFile")> _
    Private Shared Function WriteFileString(ByVal hFile As Integer, ByVal Buffer As String, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    End Function


    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure PORT_INFO_1
        <MarshalAs(UnmanagedType.LPTStr)> _
        Public pName As String
    End Structure

    ''' <summary>
    ''' This is the level-2 record that EnumPorts fills and AvailablePorts walks. With the default
    ''' Ansi layout the string members marshal as ANSI pointers, matching EnumPortsA.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure PORT_INFO_2
        Public pPortName As String
        Public pMonitorName As String
        Public pDescription As String
        Public fPortType As Integer
        Public Reserved As Integer
    End Structure

    ''' <summary>
    ''' EnumPortsA at level 2 writes an array of PORT_INFO_2 records followed by their strings into
    ''' lpbPorts. When the buffer is too small, it reports the size it needs in pcbNeeded.
    ''' </summary>
    <DllImport("winspool.drv", EntryPoint:="EnumPortsA")> _
    Private Shared Function EnumPorts(pName _
    As String, Level As Integer, lpbPorts As IntPtr _
  , cbBuf As Int32, ByRef pcbNeeded As Int32 _
    , ByRef pcReturned As Int32) As Int32
    End Function

    ''*
    '* Memory usage functions.
    '
    <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory")> _
    Private Shared Sub CopyMem(ByVal pTo As String, ByVal uFrom As IntPtr, ByVal lSize As Integer)
    End Sub

    <DllImport("kernel32.dll")> _
    Private Shared Function HeapAlloc(ByVal hHeap As Integer, ByVal dwFlags As Integer, ByVal dwBytes As Integer) As Long
    End Function

    <DllImport("kernel32.dll")> _
    Private Shared Function lstrlenW(ByVal lpString As Integer) As Integer
    End Function

    ''*
    '* Purge Buffer Flags purgeComm().
    'PURGE_RXABORT 
       '* Kill the pending/ongoing Read operation
       '* and returns immediately. Even if the Read
       '* operation is incomplete.

    'PURGE_RXCLEAR 
       '* Clear the input buffer now.

    'PURGE_TXABORT 
       '* Kill the pending/ongoing Write operation 
       '* and return immediately. Even if the Write
       '* operation is incomplete.

    'PURGE_TXCLEAR
       '* Clear the output buffer now.
    ''
    Private Enum PurgeBuffers
        ''' <summary>
        ''' Same values as the PURGE_* constants below. Write and Purge OR all four together
        ''' (&amp;HF), which is the literal 15 that Open passes to PurgeComm.
        ''' </summary>
        RXAbort = &H2
        RXClear = &H8
        TXAbort = &H1
        TXClear = &H4
    End Enum


    ''*
    '* Windows CreateFile function constants:
    '* access mode, share mode, create mode, file attributes,
    '* file flags and generic errors.
    ''
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80 ' from winnt.h
    Private Const PURGE_RXABORT As Integer = &H2
    Private Const PURGE_RXCLEAR As Integer = &H8
    Private Const PURGE_TXABORT As Integer = &H1
    Private Const PURGE_TXCLEAR As Integer = &H4
    ''' <summary>
    ''' &amp;H80000000 does not fit a positive Integer, so it is the negative bit pattern. ORed with
    ''' GENERIC_WRITE it gives the read/write access mask that CreateFile expects.
    ''' </summary>
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = &H3
    ''' <summary>
    ''' With this flag, ReadFile and WriteFile may return 0 with ERROR_IO_PENDING instead of
    ''' blocking. That is the case Read and Write handle by polling GetOverlappedResult.
    ''' </summary>
    Private Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    ''' <summary>
    ''' -1 is also the value the class keeps in mhRS whenever no channel is open.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const ACCESS_DENIED_ERROR As Integer = 5

#End Region

#Region "Public Types"
    ''*
    '*  Public types for the Class
    ''
    Public Enum DataParity
        Parity_None = 0
        Parity_Odd = 1
        Parity_Even = 2
        Parity_Mark = 3
    End Enum

    Public Enum DataStopBit
        StopBit_1 = 1
        StopBit_2 = 2
    End Enum

#End Region

#Region "Exceptions"

    Public Class CIOChannelException
        Inherits ApplicationException

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

    Public Class IOTimeoutException
        Inherits ApplicationException

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class


#End Region

#Region "Constants"
    Private Const IO_BUFFER_SIZE As Integer = 1024
    Private Const ERROR_IO_PENDING As Integer = 997
    Private Const WAIT_OBJECT_0 As Integer = 0
    Private Const ERROR_IO_INCOMPLETE As Integer = 996
    Private Const WAIT_TIMEOUT As Integer = &H102
    Private Const INFINITE As Integer = -1
    ''' <summary>
    ''' Open connects to this pipe name on the local machine (".") when CommunicationMedia is
    ''' Com_Pipe.
    ''' </summary>
    Private Const SIMULATOR_PIPE As String = "DALLAZA_SIMULATOR"
#End Region

#Region "LOGGING"
    ''' <summary>
    ''' Shared by every Rs232 instance, so turning ShowLog on for one port also mirrors every other
    ''' port's string log entries to the same window.
    ''' </summary>
    Private Shared mShowLog As Boolean = False
    Private Shared mFLog As FLog
    ''' <summary>
    ''' Computed once per process, beside the executable. InsertLog appends to it, and FileLog
    ''' derives the .trace file from it.
    ''' </summary>
    Private Shared LOG_FILE As String = Application.StartupPath & "\Datalog.log"

#End Region

#Region "Properties"

    ''' <summary>
    ''' The parity letter is taken from the enum name by Substring(7, 1): "Parity_" has 7
    ''' characters, so Parity_Even gives "E" and Parity_None gives "N". The stop bits are printed as
    ''' their numeric value.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            If mComMedia = ComMedia.Com_Serial_port Then
                Dim ParityResult As String = "NOEM"
                ParityResult = Me.meParity.ToString.Substring(7, 1)
                Return String.Format("COM ={0} Baud ={1} parity ={2} data ={3} stop ={4}", _
                                                Me.miPort, Me.miBaudrate, ParityResult, Me.miDataBit, CInt(Me.meStopBit))
            ElseIf mComMedia = ComMedia.Com_Socket Then
                Return String.Format("NET {0} {1}:{2}", CStr(IIf(mUDP, "UDP", "TCP")), mIPAddress, mTCPPort.ToString)
            Else
                Return "Simulator"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The setter only stores the value; it takes effect at the next Open. SetBaudRate is the
    ''' member that closes and reopens an open port.
    ''' </summary>
    Public Property BaudRate() As Integer
        Get
            Return Me.miBaudrate
        End Get
        Set(ByVal Value As Integer)
            Me.miBaudrate = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored only in the shown code. It is serialized and reported by Properties as " LOCKEDBAUD".
    ''' </summary>
    Public Property LockBaudRate() As Boolean
        Get
            Return Me.mLockBaud
        End Get
        Set(ByVal Value As Boolean)
            Me.mLockBaud = Value
        End Set
    End Property


    Public Property MaxPacketSize() As Integer
        Get
            Return Me.mMaxPacketSize
        End Get
        Set(ByVal Value As Integer)
            Me.mMaxPacketSize = Value
        End Set
    End Property

    Public Property PacketsInterval() As Integer
        Get
            Return Me.mPacketsInterval
        End Get
        Set(ByVal Value As Integer)
            Me.mPacketsInterval = Value
        End Set
    End Property


    ''' <summary>
    ''' This is the read size Read uses when called with 0. The default is 2048, set in New.
    ''' </summary>
    Public Property BufferSize() As Integer
        Get
            Return Me.miBufferSize
        End Get
        Set(ByVal Value As Integer)
            Me.miBufferSize = Value
        End Set
    End Property

    Public Property DataBit() As Integer
        Get
            Return Me.miDataBit
        End Get
        Set(ByVal Value As Integer)
            Me.miDataBit = Value
        End Set
    End Property

    ''' <summary>
    ''' Per-instance switch for file output. While it is False, InsertLog writes nothing to
    ''' Datalog.log and FileLog writes nothing to the .trace file.
    ''' </summary>
    Public Property Log() As Boolean
        Get
            Return mLog
        End Get
        Set(ByVal Value As Boolean)
            mLog = Value
        End Set
    End Property

    ''' <summary>
    ''' When it is not the null character, InsertLog starts a new line in the log after every
    ''' occurrence of this character. For example, setting it to vbLf gives one log line per
    ''' received line.
    ''' </summary>
    Public Property LogTerm() As Char
        Get
            Return mLogTerm
        End Get
        Set(ByVal Value As Char)
            mLogTerm = Value
        End Set
    End Property
    ''' <summary>
    ''' Global log 
    '''<c>if value is set</c> it shows the log form
    ''' </summary>
    <XmlIgnore()> _
    Public Shared Property ShowLog() As Boolean
        Get
            Return mShowLog
        End Get
        Set(ByVal Value As Boolean)
            mShowLog = Value
            If Value AndAlso mFLog Is Nothing Then
                mFLog = New FLog()
                mFLog.Show()
            End If
        End Set
    End Property


    ''*
    '* Stores the communication media.
    ''
    Private mComMedia As ComMedia

    ''*
    '* Stores the communication handle.
    ''
    Private mhRS As Integer

    ''' <summary>
    ''' Acts immediately on an open channel through EscapeCommFunction. On a closed channel the
    ''' value is discarded, not stored, so Open will not reapply it.
    ''' </summary>
    Public WriteOnly Property Dtr() As Boolean
        Set(ByVal Value As Boolean)
            If mhRS <> -1 Then
                If Value Then
                    EscapeCommFunction(mhRS, Lines.SetDtr)
                Else
                    EscapeCommFunction(mhRS, Lines.ClearDtr)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the array filled by the last Read, trimmed to the bytes received. After a read of
    ''' zero bytes it holds a single 0 byte, and before the first Read it is Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property InputStream() As Byte()
        Get
            Return mabtRXbuf
        End Get
    End Property

    ''' <summary>
    ''' Each byte becomes the Char with the same code, so &amp;H41 becomes "A" and &amp;HB0 becomes
    ''' "°". The resulting string is also written to the log through InsertLog before it is
    ''' returned.
    ''' </summary>
    Public Overridable ReadOnly Property InputStreamString() As String
        Get
            Dim i As Integer
            Dim s As String = ""

            For i = 0 To mabtRXbuf.Length - 1
                s &= ChrW(mabtRXbuf(i))
            Next i
            InsertLog(s)
            Dim s1 As String = ""
            For Each ch As Char In s
                If (ch < ChrW(32) AndAlso Not (CStr(ch) = Microsoft.VisualBasic.vbCr OrElse CStr(ch) = Microsoft.VisualBasic.vbLf)) OrElse ch > ChrW(127) Then
                    s1 &= Hex(AscW(ch)).PadLeft(2, "0"c)
                Else
                    s1 &= ch
                End If
            Next
            If Not s1.EndsWith(vbCr) AndAlso Not s1.EndsWith(vbLf) Then
                s1 &= vbCrLf
            End If
            Return s
        End Get
    End Property


    ''' <summary>
    ''' True for every medium once Open has stored a handle, or the placeholder 1 for a socket or
    ''' pipe, in mhRS.
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return Not (Me.mhRS = -1)
        End Get
    End Property

    ''' <summary>
    ''' Reads the live modem input lines of the serial port. It throws ApplicationException if the
    ''' channel is closed or if GetCommModemStatus fails.
    ''' </summary>
    Public ReadOnly Property ModemStatus() As ModemStatusBit
        Get
            If mhRS = -1 Then
                Throw New ApplicationException("Please Initialize and open port before using this method")
            End If
            Dim statusBits As Integer

            If Not (GetCommModemStatus(mhRS, statusBits)) Then
                Throw New ApplicationException("Unable to get modem Status")
            End If
            Return CType(statusBits, ModemStatusBit)
        End Get
    End Property

    ''' <summary>
    ''' Builds the "baud,parity,data,stop" definition that Open hands to BuildCommDCB. For example,
    ''' 9600 baud, no parity, 8 data bits and 1 stop bit give "9600,n,8,1".
    ''' </summary>
    Public ReadOnly Property Settings() As String
        Get
            Dim Res As String
            Res = BaudRate.ToString & ","
            Select Case Me.Parity
                Case DataParity.Parity_Even : Res &= "e,"
                Case DataParity.Parity_Mark : Res &= "m,"
                Case DataParity.Parity_None : Res &= "n,"
                Case DataParity.Parity_Odd : Res &= "o,"
            End Select

            Res &= Me.DataBit.ToString & ","
            Select Case Me.StopBit
                Case DataStopBit.StopBit_1 : Res &= "1"
                Case DataStopBit.StopBit_2 : Res &= "2"
            End Select

            Return Res

        End Get
    End Property

    ''*
    '* Stores the baud rate in the class.
    ''
    Private miBaudrate As Integer


    ''*
    '* Stores the parity in the class.
    ''
    Private meParity As DataParity

    Public Property Parity() As DataParity
        Get
            Return Me.meParity
        End Get
        Set(ByVal Value As DataParity)
            Me.meParity = Value
        End Set
    End Property

    ''*
    '* Stores the hardware port number in the class.
    ''
    Private miPort As Integer


    ''*
    '* Stores the RS485 address in the class.
    Private mi485Address As Integer = -1

    ''
    Public Property Port() As Integer
        Get
            Return miPort
        End Get
        Set(ByVal Value As Integer)
            miPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Any value &gt;= 0, including 0, makes both Write overloads prefix the address when
    ''' Add485Address is set, and makes ToString append " ADD n". The default -1 means no address.
    ''' </summary>
    Public Property Address485() As Integer
        Get
            Return mi485Address
        End Get
        Set(ByVal Value As Integer)
            mi485Address = Value
        End Set
    End Property

    ''' <summary>
    ''' Like Dtr, this acts only on an open channel and keeps no state.
    ''' </summary>
    Public WriteOnly Property Rts() As Boolean
        Set(ByVal Value As Boolean)
            If mhRS <> -1 Then
                If Value Then
                    EscapeCommFunction(mhRS, Lines.SetRts)
                Else
                    EscapeCommFunction(mhRS, Lines.ClearRts)
                End If
            End If
        End Set
    End Property

    ''*
    '* Stores the amount of stop bits in the class.
    ''
    Private meStopBit As DataStopBit

    Public Property StopBit() As DataStopBit
        Get
            Return meStopBit
        End Get
        Set(ByVal Value As DataStopBit)
            meStopBit = Value
        End Set
    End Property


    ''*
    '* Stores the Timeout on receiving bytes in the class.
    ''
    Private miTimeout As Integer

    Private miBufferSize As Integer
    Private miDataBit As Integer

    ''' <summary>
    ''' A value of 0 is replaced by 400 ms. The stored value becomes ReadTotalTimeoutConstant
    ''' through pSetTimeout only if the channel is already open. Open installs its own timeouts and
    ''' never reapplies miTimeout, so Timeout must be set after Open for it to take effect.
    ''' </summary>
    Public Overridable Property Timeout() As Integer
        Get
            Return miTimeout
        End Get
        Set(ByVal Value As Integer)
            If Value = 0 Then
                miTimeout = 400
            Else
                miTimeout = Value
            End If

            pSetTimeout()
        End Set
    End Property


#End Region

#Region "Methods"
#Region "Public Methods ox COMMAPI "


#Region "NON MODBUS PROTOCOL BEGIN"
    ''' <summary>
    ''' If set, low level functions of class add the 485 address before call to Write nad Write2Read function 
    '''<c>if i485Address</c> specified the address - if negative or zero, not specified the address to add
    '''<c>if not set the 485 address are added by the application layer</c> Write and Wirte2READ 
    ''' </summary>
    Dim mAdd485Address As Boolean = True

    ''' <summary>
    ''' If set, low level functions of class add the 485 address before call to Write nad Write2Read function 
    '''<c>if i485Address</c> specified the address - if negative or zero, not specified the address to add
    '''<c>if not set the 485 address are added by the application layer</c> Write and Wirte2READ 
    ''' </summary>
    <XmlIgnore()> _
    Public Property Add485Address() As Boolean
        Get
            Return mAdd485Address
        End Get
        Set(ByVal Value As Boolean)
            mAdd485Address = Value
        End Set
    End Property

    Dim mRemove485Address As Boolean = True
    ''' <summary>
    ''' XmlIgnore keeps this flag out of SerializePort and SerializePortToXml, so a port produced by
    ''' Clone or DeSerializePort starts again with the initial True.
    ''' </summary>
    <XmlIgnore()> _
    Public Property Remove485Address() As Boolean
        Get
            Return mRemove485Address
        End Get
        Set(ByVal Value As Boolean)
            mRemove485Address = Value
        End Set
    End Property
#End Region

    Dim mAccessDeniedError As Boolean = False
    ''' <summary>
    ''' Write(Byte()) sets this when WriteFile fails with error 5 (access denied), and clears it
    ''' when the write is pending or fails with any other code. An immediate successful write leaves
    ''' it unchanged.
    ''' </summary>
    <XmlIgnore()> _
    Public Property AccessDeniedError() As Boolean
        Get
            Return mAccessDeniedError
        End Get
        Set(ByVal Value As Boolean)
            mAccessDeniedError = Value
        End Set
    End Property
    ''' <summary>
    ''' ANDs the requested bit with ModemStatus. For example, Line = ClearToSendOn (&amp;H10)
    ''' against a status of &amp;H30 gives &amp;H10, so the result is True. It throws exactly when
    ''' ModemStatus does.
    ''' </summary>
    Function CheckLineStatus(ByVal Line As ModemStatusBit) As Boolean
        Return CBool(Me.ModemStatus And Line)
    End Function
    ''' <summary>
    ''' Discards only the bytes the driver has already received. A pending read is not aborted and
    ''' the output queue is untouched.
    ''' </summary>
    Sub ClearInputBuffer()
        If mhRS <> -1 Then
            PurgeComm(mhRS, PURGE_RXCLEAR)
        End If
    End Sub

    ''' <summary>
    ''' Each branch releases its own resource and resets mhRS to -1, so a second call does nothing.
    ''' Errors from shutting down the socket are ignored so that the socket is still closed.
    ''' </summary>
    Sub Close()
        If mhRS <> -1 Then
            If mComMedia = ComMedia.Com_Serial_port Then
                CloseHandle(Me.mhRS)
                mhRS = -1
            ElseIf mComMedia = ComMedia.Com_Socket Then
                Try
                    mSocket.Shutdown(SocketShutdown.Both)
                    mSocket.Close()
                Catch ex As Exception
                End Try

                mhRS = -1
            ElseIf mComMedia = ComMedia.Com_Pipe Then
                mPipe.Close()
                mhRS = -1
            End If

        End If
    End Sub

    ''' <summary>
    ''' Clears the position fields and the event handle before a new serial session. Internal and
    ''' InternalHigh are left to the system.
    ''' </summary>
    Private Sub ResetOverlapped()
        mOverlapped.OffSet = 0
        mOverlapped.OffSetHigh = 0
        mOverlapped.hEvent = 0
    End Sub

    ''' <summary>
    ''' For a serial port, CreateFile is tried up to retries times with 250 ms between attempts.
    ''' With the default 3 that means three attempts and two sleeps, about 500 ms in all; 0 or 1
    ''' means a single attempt. Socket and pipe ignore retries.
    ''' </summary>
    Sub Open(Optional ByVal retries As Integer = 3)
        If mComMedia = ComMedia.Com_Serial_port Then
            Dim commDcb As DCB

            ResetOverlapped()

            Dim timeouts As COMMTIMEOUTS

            Try
                Do
                    ' The "\\.\" device prefix lets ports above COM9 open. Share mode 0 opens the
                    ' port exclusively.
                    mhRS = CreateFile("\\.\COM" & miPort.ToString, GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, FILE_FLAG_OVERLAPPED, 0)
                    If mhRS <= 0 Then
                        retries -= 1
                        If retries > 0 Then
                            Threading.Thread.Sleep(250)
                        End If
                    End If
                Loop Until retries <= 0 OrElse mhRS > 0
            Catch ex As Exception
                InsertLog("Unable to opne COM " & ex.Message & miPort.ToString & vbCrLf)
                Throw New Rs232.CIOChannelException("Unable to opne COM " & ex.Message & miPort.ToString)
            End Try

            ' mhRS is -1 here only when every attempt failed.
            If mhRS <> -1 Then
                Try
                    ' Asks the driver for 2048-byte input and output queues and purges both, so
                    ' nothing left from an earlier session is read.
                    SetupComm(mhRS, 2048, 2048)
                    PurgeComm(mhRS, 15)
                    ' ReadIntervalTimeout = -1 (MAXDWORD) with both read totals at 0 makes
                    ' ReadFile return at once with whatever is buffered, even nothing. This stays
                    ' in force until the Timeout property is set.
                    timeouts.ReadIntervalTimeout = -1
                    timeouts.ReadTotalTimeoutMultiplier = 0
                    timeouts.ReadTotalTimeoutConstant = 0
                    timeouts.WriteIntervalMultiplier = 0
                    timeouts.WriteTotalTimeoutCostant = 0
                    SetCommTimeouts(mhRS, timeouts)
                    ' GetCommState fills the DCB, including its length and current flags, so that
                    ' BuildCommDCB changes only baud, parity, data and stop bits from Settings.
                    GetCommState(mhRS, commDcb)
                    Dim ParityResult As String
                    ParityResult = Me.meParity.ToString.Substring(7, 1)
                    BuildCommDCB(Me.Settings, commDcb)

                    commDcb.Bits1 = commDcb.Bits1 And Not (ABORT_ON_ERROR_BIT)
                    commDcb.Bits1 = commDcb.Bits1 And Not (DTR_CONTROL_BITS)
                    commDcb.Bits1 = commDcb.Bits1 And Not (RTS_CONTROL_BITS)

                    ' The detailed pErr2Text message goes to the log only. The Throw is caught by
                    ' the Catch below, which closes the handle and raises a generic "Unable to set
                    ' COM" exception.
                    If SetCommState(mhRS, commDcb) = 0 Then
                        Dim tstring As String
                        tstring = pErr2Text(GetLastError)
                        InsertLog("Unable to Set COM state0" & tstring & vbCrLf)
                        Throw New Rs232.CIOChannelException("Unable to Set COM state0" & tstring)
                    End If
                Catch
                    CloseHandle(mhRS)
                    mhRS = -1
                    InsertLog("Unable to set COM" & miPort.ToString & vbCrLf)
                    Throw New Rs232.CIOChannelException("Unable to set COM" & miPort.ToString)
                End Try
            Else
                InsertLog("Unable to open COM" & miPort.ToString & vbCrLf)
                Throw New Rs232.CIOChannelException("Unable to open COM" & miPort.ToString)
            End If
        Else
            If mComMedia = ComMedia.Com_Socket Then

                ' If mIPAddress does not parse, ip stays Nothing and the IPEndPoint constructor
                ' throws before any socket exists.
                Dim ip As System.Net.IPAddress = Nothing
                System.Net.IPAddress.TryParse(mIPAddress, ip)
                ipRemoteEndPoint = New IPEndPoint(ip, mTCPPort)
                ipLocalEndPoint = New IPEndPoint(System.Net.IPAddress.Any, mTCPPort)

                Dim bResult As Boolean = True

                If mUDP Then
                    mSocket = New Socket(ipRemoteEndPoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
                Else
                    mSocket = New Socket(ipRemoteEndPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                End If

                ' The socket is non-blocking only while connecting. It is switched to blocking
                ' once connected, so Send and Receive in Write and Read wait normally.
                mSocket.Blocking = False
                mConnectionTerminated = False

                '' Add a delegate to AsyncCallback to 
                '' produce reference to a callback method
                Try

                    ' SubAsyncCallback sets mConnectionTerminated when the attempt completes,
                    ' whether it succeeded or failed. The loop polls it every 10 ms, and after 3
                    ' seconds (DateAndTime.Timer counts seconds) it gives up and closes the
                    ' socket.
                    mSocket.BeginConnect(CType(ipRemoteEndPoint, EndPoint), AddressOf SubAsyncCallback, mSocket)
                    Dim t As Double = DateAndTime.Timer

                    Do Until mConnectionTerminated
                        Threading.Thread.Sleep(10)
                        If DateAndTime.Timer - t > 3 Then
                            bResult = False
                            Try
                                mSocket.Shutdown(SocketShutdown.Both)
                            Catch
                            End Try
                            mSocket.Close()
                            Exit Do
                        End If
                    Loop
                Catch ex As Exception
                    bResult = False
                End Try

                ' A completed but refused attempt leaves Connected False and ends up here with the
                ' exception. mhRS = 1 is only a marker that the channel is open.
                If bResult AndAlso mSocket.Connected Then
                    mhRS = 1
                    mSocket.Blocking = True
                Else
                    mhRS = -1
                    InsertLog("Connection with server failed. IP: " & mIPAddress & " Port: " & mTCPPort.ToString & vbCrLf)
                    Throw New Rs232.CIOChannelException("Connection error")
                End If
            ElseIf mComMedia = ComMedia.Com_Pipe Then
                Try
                    ' Connect waits at most 100 ms for the simulator. The first BeginRead starts
                    ' the chain of PipeRxExe callbacks that fill the receive ring buffer.
                    mPipe = New NamedPipeClientStream(".", SIMULATOR_PIPE, PipeDirection.InOut, PipeOptions.Asynchronous)
                    mPipe.Connect(100)
                    If mPipe.IsConnected Then
                        mhRS = 1
                        mPipeStreamWriter = New StreamWriter(mPipe, System.Text.Encoding.GetEncoding(1252))
                        mPipeStreamWriter.AutoFlush = True
                        mPipeStreamReader = New StreamReader(mPipe, System.Text.Encoding.GetEncoding(1252))

                        mPipe.BeginRead(mRxBuffer, 0, mRxBuffer.Length, AddressOf PipeRxExe, mPipe)
                    Else
                        mPipe = Nothing
                        mhRS = -1
                        InsertLog("Connection with simulator pipe failed" & vbCrLf)
                        Throw New Rs232.CIOChannelException("Connection error")
                    End If
                Catch ex As Exception
                    mhRS = -1
                    InsertLog("Connection with simulator pipe failed" & vbCrLf)
                    Throw New Rs232.CIOChannelException("Connection error")
                End Try

            End If
        End If

    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread. It only raises the flag that the connect loop in Open is
    ''' waiting on.
    ''' </summary>
    Private Sub SubAsyncCallback(ByVal ar As IAsyncResult)

        If ar.IsCompleted Then

            '' The async operation is completed
            mConnectionTerminated = True


        End If

    End Sub

    ''' <summary>
    ''' Producer side of the mRxData ring buffer. One slot is always left empty so that push = pop
    ''' means empty, and bytes that do not fit are dropped. For example, with push = 4094 and pop =
    ''' 0, a 5-byte read stores one byte and push becomes 4095. Only this method writes mRxDataPush
    ''' and only Read writes mRxDataPop.
    ''' </summary>
    Private Sub PipeRxExe(ByVal ar As IAsyncResult)
        Dim stream As NamedPipeClientStream = DirectCast(ar.AsyncState, NamedPipeClientStream)

        Dim bytesread As Integer
        Try
            bytesread = stream.EndRead(ar)
        Catch
            Return
        End Try
        Dim idx As Integer = mRxDataPush
        Dim job As Integer = mRxDataPush + 1
        If job >= mRxData.Length Then
            job = 0
        End If
        Dim k As Integer = 0
        While k < bytesread AndAlso job <> mRxDataPop
            mRxData(idx) = mRxBuffer(k)
            idx = job
            k += 1
            job += 1
            If job >= mRxData.Length Then
                job = 0
            End If
        End While
        mRxDataPush = idx
        ' A read of 0 bytes means the pipe was closed, so the chain stops. A failed EndRead also
        ' ends it through the Return above.
        If bytesread > 0 Then
            stream.BeginRead(mRxBuffer, 0, mRxBuffer.Length, AddressOf PipeRxExe, stream)
        End If
    End Sub

    ''' <summary>
    ''' Stores all settings through their properties, then opens with three CreateFile attempts.
    ''' BufferSize becomes the default read size.
    ''' </summary>
    Sub Open(ByVal Port As Integer, ByVal BaudRate As Integer, ByVal DataBit As Integer, ByVal Parity As DataParity, ByVal StopBit As DataStopBit, ByVal BufferSize As Integer)
        Me.Port = Port
        Me.BaudRate = BaudRate
        Me.DataBit = DataBit
        Me.Parity = Parity
        Me.StopBit = StopBit
        Me.BufferSize = BufferSize
        Open(3)

    End Sub

    ''' <summary>
    ''' mhRS &gt;= 0 means open. In that case the port is closed and reopened at the new rate; if
    ''' reopening fails, the exception is swallowed and the port is left closed. On a closed port
    ''' the rate is only stored and logged.
    ''' </summary>
    Sub SetBaudRate(ByVal BaudRate As Integer)
        If mhRS >= 0 Then
            Me.Close()
            Me.BaudRate = BaudRate

            Try
                Me.Open(3)
            Catch ex As Exception
                Me.Close()

            End Try
        Else
            InsertLog("--------- BUAD RATE = " & BaudRate.ToString & " ---------------------" & vbCrLf)
            Me.BaudRate = BaudRate

        End If
    End Sub


    ''' <summary>
    ''' &amp;H1000 is FORMAT_MESSAGE_FROM_SYSTEM, so the text comes from the system message table
    ''' into a 256-character buffer. For example, code 5 gives "Access is denied." followed by a
    ''' line break. Unknown codes give "Error not Found".
    ''' </summary>
    Public Function pErr2Text(ByVal lCode As Integer) As String

        Dim dwFlags As Integer
        Dim sRes As System.Text.StringBuilder
        Dim nSize As Integer
        dwFlags = &H1000
        sRes = New System.Text.StringBuilder(256)
        nSize = 256

        If FormatMessage(dwFlags, 0, lCode, 0, sRes, nSize, 0) > 0 Then
            Return sRes.ToString
        Else
            Return "Error not Found"
        End If

    End Function

    ''' <summary>
    ''' With ReadIntervalTimeout and the multiplier at 0, ReadFile completes when the buffer is full
    ''' or after miTimeout ms in total. A write may take 10 ms per byte plus 100 ms, so 20 bytes
    ''' allow 300 ms.
    ''' </summary>
    Private Sub pSetTimeout()

        Dim timeouts As COMMTIMEOUTS

        If mhRS <> -1 Then
            'use the whole buffer in Timeouts
            timeouts.ReadIntervalTimeout = 0
            timeouts.ReadTotalTimeoutMultiplier = 0

            timeouts.ReadTotalTimeoutConstant = Me.miTimeout
            timeouts.WriteIntervalMultiplier = 10
            timeouts.WriteTotalTimeoutCostant = 100

            SetCommTimeouts(mhRS, timeouts)
        End If

    End Sub

    ''' <summary>
    ''' Idle budget in ms for the polling loops in Read and Write. It grows by 5 for each poll in
    ''' which the byte count did not change. At 0 or below, the loops spin on GetOverlappedResult
    ''' without sleeping until the operation completes.
    ''' </summary>
    Private mRxTxTimeout As Integer
    Public Property RxTxTimeout() As Integer
        Get
            Return mRxTxTimeout
        End Get
        Set(ByVal Value As Integer)
            mRxTxTimeout = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the number of bytes received and leaves them in mabtRXbuf. A closed channel returns
    ''' 0 without touching the buffer.
    ''' </summary>
    Function Read(ByVal Bytes2Read As Integer) As Integer
        Dim BytesRead As Integer, BytesToRead As Integer
        Dim retcode As Integer

        Dim LastBytesRead As Integer = 0
        Dim TimeoutRx As Integer = 0

        ' A request of 0 bytes means "use BufferSize" (2048 by default).
        If Bytes2Read = 0 Then
            Bytes2Read = Me.miBufferSize
        End If

        If mhRS = -1 Then
            Return 0
        End If

        System.Threading.Thread.Sleep(1)

        ReDim mabtRXbuf(Bytes2Read - 1)

        If mComMedia = ComMedia.Com_Serial_port Then
            Try
                retcode = ReadFile(mhRS, mabtRXbuf, Bytes2Read, BytesToRead, mOverlapped)

                ' ReadFile returning nonzero means the data was already available, and BytesToRead
                ' holds the count.
                If retcode = 0 Then
                    LastBytesRead = BytesToRead

                    Dim mylasterr As Integer = GetLastError()
                    ' The idle counter resets whenever the byte count changes, so only silence
                    ' counts toward mRxTxTimeout. For example, with 100 ms the loop gives up after
                    ' about 20 unchanged polls, and Read then returns 0.
                    If mylasterr = ERROR_IO_PENDING Then
                        Do
                            retcode = GetOverlappedResult(mhRS, mOverlapped, BytesToRead, 0)
                            If retcode = 0 AndAlso mRxTxTimeout > 0 Then
                                If BytesToRead = LastBytesRead Then
                                    TimeoutRx += 5
                                    If TimeoutRx >= mRxTxTimeout Then
                                        Exit Do
                                    End If

                                    Threading.Thread.Sleep(5)
                                Else
                                    TimeoutRx = 0
                                End If

                                LastBytesRead = BytesToRead
                            End If
                        Loop While retcode = 0
                    Else
                        ' Any other error code is treated as completed, and Read returns whatever
                        ' count ReadFile reported.
                        retcode = 1
                    End If

                End If

                ' Trims the buffer to the bytes received; for example, a 2048-byte request that
                ' got 5 bytes leaves an array of length 5. A result of zero leaves a one-element
                ' array, never an empty one.
                If BytesToRead > 0 Then
                    If BytesToRead <> Bytes2Read Then
                        ReDim Preserve Me.mabtRXbuf(BytesToRead - 1)
                    End If
                Else
                    ReDim mabtRXbuf(0)
                End If

                If retcode = 0 Then
                    Return 0
                Else
                    Return BytesToRead
                End If
            Catch ex As Exception
                Throw New ApplicationException("Read Error :" & ex.Message, ex)
            End Try
        ElseIf mComMedia = ComMedia.Com_Socket Then
            If CheckServerConnection() Then
                Try

                    ' Takes only what Available reports, capped at the buffer length, so a socket
                    ' read never blocks. Receive errors count as 0 bytes.
                    If mSocket.Available > 0 Then
                        BytesToRead = mSocket.Receive(mabtRXbuf, Math.Min(mSocket.Available, mabtRXbuf.Length), SocketFlags.None)
                    Else
                        BytesToRead = 0
                    End If

                Catch ex As Exception
                    BytesToRead = 0
                End Try
            Else
                BytesToRead = 0
            End If

            If BytesToRead > 0 Then
                If BytesToRead <> Bytes2Read Then
                    ReDim Preserve Me.mabtRXbuf(BytesToRead - 1)
                End If
            Else
                ReDim mabtRXbuf(0)
            End If

            Return BytesToRead

        ElseIf mComMedia = ComMedia.Com_Pipe Then
            If CheckPipeConnection() Then
                ' Counts the queued bytes, allowing for wraparound. For example, with pop = 4090
                ' and push = 6 the count is 4096 - 4090 + 6 = 12.
                If mRxDataPop <> mRxDataPush Then
                    If mRxDataPush > mRxDataPop Then
                        BytesToRead = mRxDataPush - mRxDataPop
                    Else
                        BytesToRead = mRxData.Length - mRxDataPop + mRxDataPush
                    End If
                Else
                    BytesToRead = 0
                End If

                If BytesToRead > 0 Then
                    ' The count is not capped by Bytes2Read: the array is resized to hold every
                    ' queued byte, and pop advances past all of them.
                    If BytesToRead <> Bytes2Read Then
                        ReDim Preserve Me.mabtRXbuf(BytesToRead - 1)
                    End If
                    For i As Integer = 0 To BytesToRead - 1
                        mabtRXbuf(i) = mRxData(mRxDataPop)
                        mRxDataPop += 1
                        If mRxDataPop >= mRxData.Length Then
                            mRxDataPop = 0
                        End If
                    Next

                Else
                    ReDim mabtRXbuf(0)
                End If

                ' If the pipe is not connected, the function ends without an explicit Return and
                ' so returns 0.
                Return BytesToRead

            End If

        End If


    End Function
    ''*
    '* Stores the passed Data in the serial port.
    '* At first it asures that the port is opened.
    '* After that the data is written to the port.
    '*
    '* @returns "True" for successful operation.
    ''
    Function Write(ByVal buffer() As Byte) As Boolean
        Dim BytesWritten As Integer
        Dim retval As Integer
        Dim BytesTotal As Integer
        Dim TimeoutTx As Integer


        TimeoutTx = 0
        ' Logged to both the data log and the trace before returning False.
        If mhRS = -1 Then
            InsertLog("WRITE ERROR 1: NO FILE HANDLE" & vbCrLf)
            FileLog("WRITE ERROR 1: NO FILE HANDLE")
            Return False
        End If

        System.Threading.Thread.Sleep(1)
        If mAdd485Address And mi485Address >= 0 Then
            ' buffer1 is two bytes longer (upper bound Length + 1), and the payload is copied from
            ' index 2 to leave room for the two address bytes.
            Dim buffer1(buffer.Length + 1) As Byte
            buffer.CopyTo(buffer1, 2)
            ' The RS-485 prefix is two bytes: the tens and the units of the address, each plus
            ' &H30 (ASCII "0"). For addresses 0–99 these are ASCII digits:
            ' address 7 gives &H30 &H37, address 23 gives &H32 &H33. From 100 on the first
            ' byte is no longer a digit, and above 2079 CByte throws OverflowException.
            buffer1(0) = CByte(mi485Address \ 10 + &H30)
            buffer1(1) = CByte(mi485Address Mod 10 + &H30)
            buffer = buffer1
        End If
        If mComMedia = ComMedia.Com_Serial_port Then
            Try
                '*
                '* When we change direction on RS485 port we need to Purge the
                '* com buffer to sure we didn't portion of any byte transmitted
                '*/
                FileLog("PURGE BEGIN 1.1")
                ' Purging before each write also discards any reply still unread in the driver.
                ' Callers must Read a response before the next Write.
                PurgeComm(Me.mhRS, PurgeBuffers.RXAbort Or PurgeBuffers.RXClear Or PurgeBuffers.TXAbort Or PurgeBuffers.TXClear)
                FileLog("PURGE END 1.1")

                '*
                '* Write File.
                '*/
                FileLog("WRITE BEGIN 1")
                InsertLog("TX: ", buffer)
                retval = WriteFile(mhRS, buffer, buffer.Length, BytesWritten, mOverlapped)
                BytesTotal = BytesWritten
                If retval = 0 Then
                    Dim mylasterr As Integer = GetLastError()
                    ' Access denied is flagged rather than thrown. The byte-count check after the
                    ' loop then decides the result.
                    If mylasterr = ACCESS_DENIED_ERROR Then
                        mAccessDeniedError = True
                        retval = 1
                    ElseIf mylasterr = ERROR_IO_PENDING Then
                        mAccessDeniedError = False
                        Do
                            retval = GetOverlappedResult(mhRS, mOverlapped, BytesWritten, 0)
                            ' Same idle-timeout polling as in Read. On expiry, PurgeComm aborts
                            ' the write still in progress before the loop exits.
                            If retval = 0 AndAlso mRxTxTimeout > 0 Then
                                If BytesTotal = BytesWritten Then
                                    TimeoutTx += 5
                                    If TimeoutTx >= mRxTxTimeout Then
                                        FileLog("PURGE BEGIN 1.2")
                                        PurgeComm(Me.mhRS, PurgeBuffers.RXAbort Or PurgeBuffers.RXClear Or PurgeBuffers.TXAbort Or PurgeBuffers.TXClear)
                                        FileLog("PURGE END 1.2")
                                        Exit Do
                                    End If

                                    Threading.Thread.Sleep(5)
                                Else
                                    TimeoutTx = 0
                                End If

                                BytesTotal = BytesWritten
                            End If
                        Loop While retval = 0
                    Else
                        mAccessDeniedError = False
                        retval = 1
                    End If
                End If
                FileLog("WRITE END 1")
                ' Success requires that every byte, including any address prefix, was written.
                If retval = 0 OrElse BytesWritten <> buffer.Length Then
                    InsertLog("WRITE ERROR 1" & vbCrLf)
                    Return False
                End If
            Catch
                Throw

            End Try
        ElseIf mComMedia = ComMedia.Com_Socket Then
            If CheckServerConnection() Then
                Try
                    InsertLog("TX: ", buffer)
                    Dim s As String = ""
                    For Each b As Byte In buffer
                        If (b < Asc(" ") AndAlso b <> Asc(vbCr) AndAlso b <> Asc(vbLf)) OrElse b > 127 Then
                            s &= b.ToString("X2")
                        Else
                            s &= ChrW(b)
                        End If

                    Next
                    If Not s.EndsWith(vbCr) AndAlso Not s.EndsWith(vbLf) Then
                        s &= vbCrLf
                    End If
                    ' The socket is blocking after Open, so Send waits for buffer space. Zero
                    ' bytes sent counts as a failure.
                    BytesWritten = mSocket.Send(buffer, buffer.Length, SocketFlags.None)
                    If BytesWritten = 0 Then
                        InsertLog("SERVER ERROR" & vbCrLf)
                        Return False
                    End If
                Catch ex As Exception
                    InsertLog("SERVER ERROR" & vbCrLf)
                    Return False
                End Try
            Else
                InsertLog("SERVER ERROR" & vbCrLf)
                Return False
            End If
        ElseIf mComMedia = ComMedia.Com_Pipe Then
            If CheckPipeConnection() Then
                InsertLog("TX: ", buffer)
                Dim s As String = ""
                For Each b As Byte In buffer

                    ' expecting ascii protocol (not better checking?)
                    If (b < Asc(" ") AndAlso b <> Asc(vbCr) AndAlso b <> Asc(vbLf)) OrElse b > 127 Then
                        s &= b.ToString("X2")    ' non printable char (not important about meaning for simulator!)
                    Else
                        s &= ChrW(b)
                    End If
                Next
                If Not s.EndsWith(vbCr) AndAlso Not s.EndsWith(vbLf) Then
                    s &= vbCrLf
                End If

                Try
                    Dim txBuffer((buffer.Length) - 1) As Char
                    For idx As Integer = 0 To buffer.Length - 1
                        ' Bytes are written one at a time. Any exception is logged and reported as
                        ' False.
                        mPipe.WriteByte(buffer(idx))
                    Next
                    Return True
                Catch
                    InsertLog("PIPE ERROR" & vbCrLf)
                    Return False
                End Try
            End If
        End If


        Return True

    End Function

    Function Write(ByVal Buffer As String) As Boolean
        Dim BytesWritten As Integer
        Dim retval As Integer, BytesTotal As Integer
        Dim TimeoutTx As Integer

        TimeoutTx = 0
        If mhRS = -1 Then
            InsertLog("WRITE ERROR 2: NO FILE HANDLE" & vbCrLf)
            FileLog("WRITE ERROR 2: NO FILE HANDLE")
            Return False
        End If


        System.Threading.Thread.Sleep(1)


        If mAdd485Address And mi485Address >= 0 Then
            ' Format pads the address to at least two digits, so 7 gives "07" and 123 gives "123".
            Buffer = Format(mi485Address, "00") & Buffer
        End If
        If mComMedia = ComMedia.Com_Serial_port Then
            '*
            '* When we change direction on RS485 port we need to Purge the
            '* com buffer to sure we didn't portion of any byte transmitted
            '*/
            FileLog("PURGE BEGIN 2.1")
            PurgeComm(Me.mhRS, PurgeBuffers.RXAbort Or PurgeBuffers.RXClear Or PurgeBuffers.TXAbort Or PurgeBuffers.TXClear)
            FileLog("PURGE END 2.1")

            '*
            '* Write File.
            '*/
            FileLog("WRITE BEGIN 2")
            InsertLog(Buffer)
            ' BytesWritten counts bytes, and the check below compares it with the character count.
            ' The two agree only when every character maps to one byte.
            retval = WriteFileString(mhRS, Buffer.ToString, Buffer.Length, BytesWritten, mOverlapped)
            BytesTotal = BytesWritten
            If retval = 0 Then
                Dim mylasterr As Integer = GetLastError()
                If mylasterr = ERROR_IO_PENDING Then
                    Do

                        retval = GetOverlappedResult(mhRS, mOverlapped, BytesWritten, 0)
                        If retval = 0 AndAlso mRxTxTimeout > 0 Then
                            If BytesTotal = BytesWritten Then
                                TimeoutTx += 5
                                If TimeoutTx >= mRxTxTimeout Then
                                    FileLog("PURGE BEGIN 1.2")
                                    PurgeComm(Me.mhRS, PurgeBuffers.RXAbort Or PurgeBuffers.RXClear Or PurgeBuffers.TXAbort Or PurgeBuffers.TXClear)
                                    FileLog("PURGE END 1.2")
                                    Exit Do
                                End If

                                Threading.Thread.Sleep(5)
                            Else
                                TimeoutTx = 0
                            End If

                            BytesTotal = BytesWritten
                        End If
                    Loop While retval = 0
                Else
                    retval = 1

                End If

            End If

            FileLog("WRITTEN " & BytesWritten & " BYTES")
            FileLog("WRITE END 2")
            If retval = 0 OrElse BytesWritten <> Buffer.Length Then
                InsertLog("WRITE ERROR 2" & vbCrLf)
                Return False
            End If
        ElseIf mComMedia = ComMedia.Com_Socket Then
            If CheckServerConnection() Then
                Try
                    ' b has one spare element, and only Buffer.Length bytes are sent. A character
                    ' above U+00FF makes CByte throw, which the Catch turns into False.
                    Dim b(Buffer.Length) As Byte
                    For i As Integer = 0 To Buffer.Length - 1
                        b(i) = CByte(AscW(Buffer(i)))
                    Next
                    BytesWritten = mSocket.Send(b, Buffer.Length, SocketFlags.None)
                    If BytesWritten = 0 Then
                        InsertLog("SERVER ERROR" & vbCrLf)
                        Return False
                    End If
                Catch ex As Exception
                    InsertLog("SERVER ERROR" & vbCrLf)
                    Return False
                End Try
            Else
                InsertLog("SERVER ERROR" & vbCrLf)
                Return False
            End If

        ElseIf mComMedia = ComMedia.Com_Pipe Then
            If CheckPipeConnection() Then
                ' The conversion here is outside the Try, so a character above U+00FF raises an
                ' OverflowException to the caller.
                Dim b(Buffer.Length) As Byte
                For i As Integer = 0 To Buffer.Length - 1
                    b(i) = CByte(AscW(Buffer(i)))
                Next
                Try
                    mPipe.Write(b, 0, Buffer.Length)
                    Return True
                Catch
                    InsertLog("PIPE ERROR" & vbCrLf)
                    Return False

                End Try
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Socket.Connected reflects the result of the last Send or Receive. A peer that dropped
    ''' silently is therefore noticed only after an operation fails.
    ''' </summary>
    Function CheckServerConnection() As Boolean
        Return mSocket.Connected
    End Function

    Function CheckPipeConnection() As Boolean
        If mPipe IsNot Nothing Then
            Return mPipe.IsConnected
        End If
        Return False
    End Function

    ''' <summary>
    ''' Aborts pending serial reads and writes and empties both driver queues. The result only tells
    ''' whether a channel was open.
    ''' </summary>
    Function Purge() As Boolean
        If mhRS = -1 Then
            FileLog("PURGE ERROR 3: NO FILE HANDLE")
            Return False
        End If

        FileLog("PURGE BEGIN 3")
        PurgeComm(Me.mhRS, PurgeBuffers.RXAbort Or PurgeBuffers.RXClear Or PurgeBuffers.TXAbort Or PurgeBuffers.TXClear)
        FileLog("PURGE END 3")
        Return True

    End Function

#End Region
#Region "Public Methods"

    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor. Its defaults (serial COM1, 9600 8N1, 500
    ''' ms, 2048-byte reads) also stand for any element missing from a loaded XML file.
    ''' </summary>
    Sub New()
        Me.mComMedia = ComMedia.Com_Serial_port
        Me.mhRS = -1
        Me.miPort = 1
        Me.miTimeout = 500
        Me.miBaudrate = 9600
        Me.meParity = DataParity.Parity_None
        Me.meStopBit = DataStopBit.StopBit_1
        Me.miDataBit = 8
        Me.miBufferSize = 2048
        mLockBaud = False
        mMaxPacketSize = 100
        mPacketsInterval = 5
    End Sub

    ''' <summary>
    ''' Copies the configuration by round-tripping it through XML. The handle, socket, pipe and
    ''' XmlIgnore flags are not copied, so the clone starts closed. If serialization fails, the
    ''' empty string fails to parse and a default Rs232 is returned.
    ''' </summary>
    Public Function Clone() As Rs232
        Return DeSerializePortFromStream(Me.SerializePortToXml)
    End Function


    ''*
    '*  Return the parity char for the actual configuration
    ''
    Public Function GetParity() As String
        Select Case meParity
            Case DataParity.Parity_None : Return "N"
            Case DataParity.Parity_Even : Return "E"
            Case DataParity.Parity_Odd : Return "O"
            Case DataParity.Parity_Mark : Return "M"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' A serial port prints as "COM1 9600 N81", and with Address485 = 5 it becomes "COM1 9600 N81
    ''' ADD 5". A UDP port prints as "UDP " followed by address:port.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim res As String
        If mComMedia = ComMedia.Com_Serial_port Then
            res = "COM" & Me.miPort.ToString & " " & miBaudrate.ToString & " " & GetParity() & miDataBit.ToString & CInt(meStopBit).ToString
        ElseIf mComMedia = ComMedia.Com_Socket Then
            If mUDP Then
                res = "UDP "
            Else
                res = "TCP "
            End If
            res &= mIPAddress & ":" & mTCPPort
        ElseIf mComMedia = ComMedia.Com_Pipe Then
            res = "Simulator"
        Else
            res = "Unknown"
        End If
        If mi485Address >= 0 Then
            res &= " ADD " & mi485Address.ToString
        End If
        Return res
    End Function

    ''' <summary>
    ''' Adds the stored options to ToString, for example "COM1 9600 N81 PACKET=100 INTERVAL=5".
    ''' </summary>
    Public Function Properties() As String
        Dim res As String = ToString()
        If Me.mLockBaud Then
            res &= " LOCKEDBAUD"
        End If
        res &= " PACKET=" & mMaxPacketSize.ToString
        res &= " INTERVAL=" & mPacketsInterval.ToString
        Return res
    End Function

    ''' <summary>
    ''' The file name is relative to the executable's folder. A missing file or any read or parse
    ''' error yields a default Rs232 instead of an exception.
    ''' </summary>
    Public Shared Shadows Function DeSerializePort(Optional ByVal config_file As String = "Port.xml") As Rs232
        Dim fs As FileStream = Nothing
        Try
            If File.Exists(Application.StartupPath & "\" & config_file) Then
                fs = New FileStream(Application.StartupPath & "\" & config_file, FileMode.Open)
                Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(Rs232))
                Return DirectCast(mySerializer.Deserialize(fs), Rs232)
            End If
            Return New Rs232
        Catch ex As Exception
            Return New Rs232
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Function

#Region "Modbus, RTU, ... protocols "
    ''' <summary>
    ''' Parses XML text such as that produced by SerializePortToXml, with defaults on any error.
    ''' During deserialization the Timeout setter calls pSetTimeout, which does nothing on the new,
    ''' closed object.
    ''' </summary>
    Public Shared Shadows Function DeSerializePortFromStream(ByVal strstream As String) As Rs232
        Dim fs As StringReader = New StringReader(strstream)
        Try
            Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(Rs232))
            Return DirectCast(mySerializer.Deserialize(fs), Rs232)
        Catch ex As Exception
            Return New Rs232
        Finally
            If strstream IsNot Nothing Then strstream.Clone()
        End Try

    End Function
#End Region

#Region "SERIAL"
    ''' <summary>
    ''' Overwrites the file on each call. Failures are swallowed, so the caller cannot tell whether
    ''' anything was saved.
    ''' </summary>
    Sub SerializePort(Optional ByVal config_file As String = "Port.xml")
        Dim fs As FileStream = Nothing
        Try
            Dim mySerializer As New XmlSerializer(GetType(Rs232))
            fs = New FileStream(Application.StartupPath & "\" & config_file, FileMode.Create)
            mySerializer.Serialize(fs, Me)
        Catch ex As Exception
            Return
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try

    End Sub

#Region "Modbus, RTU, ... protocols "
    ''' <summary>
    ''' XmlSerializer writes the public read/write properties of the object. The result is "" if
    ''' serialization throws.
    ''' </summary>
    Public Function SerializePortToXml() As String
        Dim sw As StringWriter = Nothing
        Dim sb As StringBuilder = New StringBuilder(4096)
        Try
            sw = New StringWriter(sb)
            Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(Rs232))
            mySerializer.Serialize(sw, Me)
            Return sb.ToString
        Catch ex As Exception
            Return ""
        Finally
            If sw IsNot Nothing Then sw.Close()
        End Try

    End Function

#End Region
#End Region
#End Region
#Region "Public Shared Methods"
    ''*
    '*  Retrieve the available serial port list
    ''
    Public Shared Function AvailablePorts() As String()
        Dim cbNeeded As Integer
        Dim cReturned As Integer
        Dim lngAns As Integer
        Dim lpPortInfo As IntPtr
        Dim i As Integer

        Dim allports(0) As String
        Try
            lngAns = EnumPorts("", 2, lpPortInfo, 0, cbNeeded, cReturned)
            lpPortInfo = Marshal.AllocHGlobal(cbNeeded + 1)
            lngAns = EnumPorts("", 2, lpPortInfo, cbNeeded, cbNeeded, cReturned)
            ' The Integer result is used as a Boolean; nonzero means the records were returned.
            If lngAns Then
                ReDim allports(cReturned - 1)
                Dim pt As IntPtr = lpPortInfo
                For i = 0 To cReturned - 1
                    Try
                        allports(i) = DirectCast(Marshal.PtrToStructure(pt, GetType(PORT_INFO_2)), PORT_INFO_2).pPortName
                        pt = New IntPtr(pt.ToInt32 + Marshal.SizeOf(GetType(PORT_INFO_2)))
                    Catch
                        allports(i) = ""
                    End Try

                Next i
                ' The pointer is cleared after freeing so that the Finally block does not free the
                ' block a second time.
                Marshal.FreeHGlobal(lpPortInfo)
                lpPortInfo = IntPtr.Zero
            ElseIf Not lngAns Then
                ReDim allports(0)
                allports(0) = ""
            End If
        Catch
            ReDim allports(0)
            allports(0) = ""

        Finally
            If lpPortInfo <> IntPtr.Zero Then Marshal.FreeHGlobal(lpPortInfo)
        End Try
        Return allports

    End Function
#End Region
#Region "NETWORK"
#Region "NON MODBUS PROTOCOL BEGIN"
    ''' <summary>
    ''' IP address of structurated cable
    ''' </summary>
    Dim mIPAddress As String

    ''' <summary>
    ''' Only a string that parses as an IP address is stored, in its normalized form. An invalid
    ''' value leaves the previous address in place.
    ''' </summary>
    Public Property IPAddress() As String
        Get
            Return mIPAddress
        End Get
        Set(ByVal Value As String)
            Dim ip As System.Net.IPAddress = Nothing
            If System.Net.IPAddress.TryParse(Value, ip) Then
                mIPAddress = ip.ToString
            End If
        End Set
    End Property
    ''' <summary>
    ''' NetMask of structurated cable
    ''' </summary>
    Dim mNetMask As String

    ''' <summary>
    ''' Validated the same way as IPAddress. GetBroadcastAddress reads it, and an empty mask is
    ''' treated as 0.0.0.0.
    ''' </summary>
    Public Property NetMask() As String
        Get
            Return mNetMask
        End Get
        Set(ByVal Value As String)
            Dim ip As System.Net.IPAddress = Nothing
            If System.Net.IPAddress.TryParse(Value, ip) Then
                mNetMask = ip.ToString
            End If
        End Set
    End Property


    ''' <summary>
    ''' TCP port used during the connection
    ''' </summary>
    Dim mTCPPort As Integer

    ''' <summary>
    ''' Open uses this port for both the remote and the local endpoint.
    ''' </summary>
    Public Property TCPPort() As Integer
        Get
            Return mTCPPort
        End Get
        Set(ByVal Value As Integer)
            mTCPPort = Value
        End Set
    End Property

    ''' <summary>
    ''' If True, the UDP protocol is used instead TCP
    ''' </summary>
    Dim mUDP As Boolean
    ''' <summary>
    ''' Selects a datagram socket in Open. Connecting such a socket only fixes the default remote
    ''' endpoint, so Open succeeds without a reply from the peer.
    ''' </summary>
    Public Property Udp() As Boolean
        Get
            Return mUDP
        End Get
        Set(ByVal Value As Boolean)
            mUDP = Value
        End Set
    End Property
    ''' <summary>
    ''' Close branches on the current value, so change the medium only while the channel is closed;
    ''' otherwise the resource opened for the old medium is not released.
    ''' </summary>
    Public Property CommunicationMedia() As ComMedia
        Get
            Return mComMedia
        End Get
        Set(ByVal value As ComMedia)
            mComMedia = value
        End Set
    End Property


#End Region
#Region "Modbus, RTU, ... protocols "
#End Region
    ''*
    '* Stores the receive buffer and the Overlapped read and write structure in the class.
    ''
    Private mabtRXbuf As Byte()
    ''' <summary>
    ''' A single structure serves both reads and writes, so only one serial operation is in flight
    ''' at a time.
    ''' </summary>
    Private mOverlapped As OVERLAPPED

    Private mConnectionTerminated As Boolean
    Private mLockBaud As Boolean
    Private mMaxPacketSize As Integer
    Private mPacketsInterval As Integer
    Private mLog As Boolean
    ''' <summary>
    ''' The null character turns off the extra line breaks in InsertLog.
    ''' </summary>
    Private mLogTerm As Char = Microsoft.VisualBasic.vbNullChar


    ''' <summary>
    ''' Saved address - used after a windows change
    ''' </summary>
    ''' <remarks></remarks>
    Dim mIPAddressSave As String = ""

#End Region
#Region "VB.NET Implementation Methods"
#Region "Serial"
#End Region
#Region "Network"

    ''' <summary>
    ''' Nothing until Open runs with Com_Socket, and CheckServerConnection reads it directly.
    ''' </summary>
    Private mSocket As Socket
    Private mServer As EndPoint
    Private ipRemoteEndPoint As IPEndPoint
    Private ipLocalEndPoint As IPEndPoint
    Private mPipe As NamedPipeClientStream

    Private mPipeStreamReader As StreamReader
    Private mPipeStreamWriter As StreamWriter
    ''' <summary>
    ''' mRxBuffer is the target of each pipe BeginRead. mRxData is the 4096-byte ring that PipeRxExe
    ''' fills and Read drains.
    ''' </summary>
    Private mRxBuffer(4096 - 1) As Byte
    Private mRxData(4096 - 1) As Byte
    ''' <summary>
    ''' Push is the next slot to write and pop the next slot to read; the buffer is empty when they
    ''' are equal.
    ''' </summary>
    Private mRxDataPush, mRxDataPop As Integer

#End Region

#End Region
    ''' <summary>
    ''' Opens and closes the log file on every call. Characters outside 32–127 are written as
    ''' &lt;XX&gt;, so CR LF becomes "&lt;0D&gt;&lt;0A&gt;". The unescaped text also goes to the
    ''' FLog window while ShowLog is on.
    ''' </summary>
    Sub InsertLog(ByVal value As String)
        If mLog Then
            Dim append As Boolean = True
            Dim FileHandle As System.IO.TextWriter = New IO.StreamWriter(Me.LOG_FILE, append)
            Dim s As String = ""

            For Each b As Char In value
                Dim i As Integer = AscW(b)
                If (i < 32 OrElse i > 127) Then
                    s &= "<" & i.ToString("X2") & ">"
                Else
                    s &= Chr(i)
                End If
                If mLogTerm <> Chr(0) AndAlso b = mLogTerm Then
                    s &= vbCrLf
                End If
            Next
            FileHandle.Write(s)
            FileHandle.Close()
        End If
        If mShowLog Then
            mFLog.AddLog(value)
        End If
    End Sub

    ''' <summary>
    ''' Debug trace of the serial calls: with Log on, each step is appended to Datalog.trace
    ''' beside LOG_FILE, one timestamped line each.
    ''' </summary>
    Sub FileLog(ByVal value As String)
        If mLog Then
            IO.File.AppendAllText(IO.Path.ChangeExtension(LOG_FILE, ".trace"), Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & value & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Writes the prefix as is, then the bytes with the same escaping; for example, "TX: " with
    ''' {&amp;H02, &amp;H41} gives "TX: &lt;02&gt;A". Unlike the String overload, it does not
    ''' forward to the FLog window.
    ''' </summary>
    Sub InsertLog(ByVal prefix As String, ByVal value As Byte())
        If mLog Then
            Dim append As Boolean = True
            Dim FileHandle As System.IO.TextWriter = New IO.StreamWriter(Me.LOG_FILE, append)
            Dim s As String = prefix
            For Each b As Byte In value
                Dim i As Integer = b
                If (i < 32 OrElse i > 127) Then
                    s &= "<" & i.ToString("X2") & ">"
                Else
                    s &= Chr(i)
                End If
                If mLogTerm <> Chr(0) AndAlso Chr(b) = mLogTerm Then
                    s &= vbCrLf
                End If
            Next
            FileHandle.Write(s)
            FileHandle.Close()
        End If

    End Sub
    Function GetBroadcastAddress() As String
        Dim res As String = ""
        If IPAddress <> "" Then
            Dim msk As String = mNetMask
            If msk = "" Then
                msk = "0.0.0.0"
            End If
            Dim ipAddr() As String = IPAddress.Split("."c)
            Dim mask() As String = msk.Split("."c)
            If mask.Length = 4 Then
                Dim ipRes(3) As Byte
                For idx As Integer = 0 To 3
                    ipRes(idx) = Byte.Parse(mask(idx))
                    ipRes(idx) = CByte(ipRes(idx) Xor 255)
                    ipRes(idx) = CByte(ipRes(idx) Or Byte.Parse(ipAddr(idx)))
                Next
                res = ipRes(0).ToString & "." & ipRes(1).ToString & "." & ipRes(2).ToString & "." & ipRes(3).ToString
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Saves the current address and writes the broadcast address directly into mIPAddress,
    ''' bypassing the property setter. It refuses while an address is already saved, so a second
    ''' call cannot overwrite the original. The change takes effect at the next Open.
    ''' </summary>
    Function SetBroadcastAddress() As Boolean
        If mIPAddressSave = "" Then
            Dim bacst As String = GetBroadcastAddress()
            If bacst <> "" Then
                mIPAddressSave = mIPAddress
                mIPAddress = bacst
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Undoes SetBroadcastAddress and clears the saved value so the pair can be used again. It
    ''' returns False if nothing was saved.
    ''' </summary>
    Function RestoreIPAddress() As Boolean
        If mIPAddressSave <> "" Then
            mIPAddress = mIPAddressSave
            mIPAddressSave = ""
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Each line goes through InsertLog, so it reaches the file only while Log is on and the window
    ''' only while ShowLog is on.
    ''' </summary>
    Public Sub AppendConfigurationToLog()
        InsertLog(" COM: " & Port.ToString & vbCrLf)
        InsertLog(" Baud-rate: " & BaudRate.ToString & vbCrLf)
        InsertLog(" Data: " & DataBit.ToString & vbCrLf)
        InsertLog(" Stop: " & StopBit.ToString & vbCrLf)
        InsertLog(" Lock baud-rate: " & LockBaudRate.ToString & vbCrLf)
        InsertLog(" 485 address: " & Address485.ToString & vbCrLf)
        InsertLog(" Server: " & IPAddress & vbCrLf)
        InsertLog(" TCP port: " & TCPPort.ToString & vbCrLf)
        InsertLog(" Packet size: " & MaxPacketSize.ToString & vbCrLf)
        InsertLog(" Packets interval: " & PacketsInterval.ToString & vbCrLf)
    End Sub

#End Region
End Class
