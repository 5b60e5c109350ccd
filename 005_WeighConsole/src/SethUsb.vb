' Drives a file-storage device over a serial port with a request and answer protocol. Each
' operation builds a two-letter ASCII command, a zero byte and its parameters. TxRx puts a cycling
' packet id in front, frames the request with StxEtxProtocol and waits for an STX…ETX answer.
' SendReceive decodes that answer and checks that it carries the expected code and length. The
' public methods then lay packed structures over the decoded bytes and turn the device's Result
' byte into SETHUSB_RESULT. Packet ids, the stop flag, the block size and the timeout are instance
' fields that every call shares, and the class does nothing to coordinate concurrent calls.
Imports System.Text
Imports System.Runtime.InteropServices
Imports Dallaza.Communication


Public Class SethUsb
    ''' <summary>
    ''' Number of transmit attempts per exchange in TxRx, and also how many repeated blocks
    ''' CopyFileTo tolerates before it sends the request again.
    ''' </summary>
    Private Const NUM_RETRY As Integer = 3
    ''' <summary>
    ''' Seconds of silence after which TxRx gives up on an attempt; this is the starting value of
    ''' RxTimeout.
    ''' </summary>
    Private Const RX_TIMEOUT As Double = 2.0
    ''' <summary>
    ''' Default number of data bytes per read or write block; a read answer can hold at most
    ''' BLOCK_SIZE_MAX of them.
    ''' </summary>
    Private Const BLOCK_SIZE As Integer = 150
    Public Const BLOCK_SIZE_MAX As Integer = 512
    ''' <summary>
    ''' Result codes the device puts in the Result byte of an answer; the public methods translate
    ''' them to SETHUSB_RESULT.
    ''' </summary>
    Public Const RES_SUCCESS As Byte = 0
    Public Const RES_DISK_NOT_READY As Byte = 1
    Public Const RES_FILE_NOT_FOUND As Byte = 2
    Public Const RES_INVALID_NAME As Byte = 4
    Public Const RES_WRITE_ACCESS_DENIED As Byte = 6
    Public Const RES_FILE_EXISTING As Byte = 7
    Public Const RES_RW_ERROR As Byte = 8
    Public Const RES_INVALID_COMMAND As Byte = 20
    Public Const RES_INVALID_DATE_TIME As Byte = 21
    Public Const RES_INVALID_PATH As Byte = 22
    Public Const RES_INVALID_SIZE As Byte = 23
    Public Const RES_FILE_NOT_OPEN As Byte = 24
    Public Const RES_INVALID_TEXT_FILE As Byte = 25
    ''' <summary>
    ''' Bit masks for CFile.Attributes, tested and set by the Attrib properties.
    ''' </summary>
    Public Const FILE_ATTRIB_READ_ONLY_MASK As Byte = &H1
    Public Const FILE_ATTRIB_HIDDEN_MASK As Byte = &H2
    Public Const FILE_ATTRIB_SYSTEM As Byte = &H4
    Public Const FILE_ATTRIB_VOLUME_LABEL As Byte = &H8
    Public Const FILE_ATTRIB_DIR As Byte = &H10
    Public Const FILE_ATTRIB_ARCHIVE As Byte = &H20

    ''' <summary>
    ''' Windows API that converts a path to its short form. When the buffer is too small it returns
    ''' the size it needs, terminator included, and it returns 0 on failure.
    ''' </summary>
    Public Declare Auto Function GetShortPathName Lib "kernel32.dll" ( _
         ByVal longPath As String, _
         <MarshalAs(UnmanagedType.LPTStr)> ByVal ShortPath As StringBuilder, _
         <MarshalAs(UnmanagedType.U4)> ByVal bufferSize As Integer) As Integer


    ''' <summary>
    ''' One row of the command table. Id matches an ECOMMAND value, StrCommand is the code sent,
    ''' StrAnswer is the code expected at bytes 1-2 of the decoded answer, and AnswerLen is the
    ''' exact decoded answer length, or -1 when the length varies.
    ''' </summary>
    Private Class CCommand
        Public Id As Integer
        Public StrCommand As String
        Public StrAnswer As String
        Public Description As String
        Public AnswerLen As Integer
        Public Sub New(ByVal cid As Integer, ByVal cmd As String, ByVal ans As String, ByVal desc As String, ByVal ans_len As Integer)
            Id = cid
            StrCommand = cmd
            StrAnswer = ans
            Description = desc
            AnswerLen = ans_len
        End Sub
        ''' <summary>
        ''' Converts the code to bytes one character at a time with Asc, without the trailing zero
        ''' that MakeCommand adds.
        ''' </summary>
        Public Function BytesCommand() As Byte()
            Dim bytes(StrCommand.Length - 1) As Byte
            For k = 0 To StrCommand.Length - 1
                bytes(k) = Asc(StrCommand(k))
            Next
            Return bytes
        End Function
    End Class

    ''' <summary>
    ''' Common 5-byte answer: packet id, 2-byte answer code, a reserved byte and the device result
    ''' code. This matches AnswerLen 5 of every command answered with "OR", and Pack 1 keeps each
    ''' field at its exact byte offset.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure TOperationResult
        <MarshalAs(UnmanagedType.U1)> _
        Public PackedId As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
        Public Command() As Byte
        <MarshalAs(UnmanagedType.U1)> _
        Public Reserved As Byte
        <MarshalAs(UnmanagedType.U1)> _
        Public Result As Byte
    End Structure

    ''' <summary>
    ''' Directory entry answer of 27 bytes: the 5-byte header, a 4-byte size, packed date and time
    ''' words, an attribute byte and a 13-character name. This matches AnswerLen 27 of DL, and
    ''' multi-byte fields are copied in the host's byte order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure TFileData
        <MarshalAs(UnmanagedType.U1)> _
        Public PackedId As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
        Public Command() As Byte
        <MarshalAs(UnmanagedType.U1)> _
        Public Reserved As Byte
        <MarshalAs(UnmanagedType.U1)> _
        Public Result As Byte
        <MarshalAs(UnmanagedType.U4)> _
        Public FileSize As UInt32
        <MarshalAs(UnmanagedType.U2)> _
        Public FileDate As UInt16
        <MarshalAs(UnmanagedType.U2)> _
        Public FileTime As UInt16
        <MarshalAs(UnmanagedType.U1)> _
        Public Atrib As Byte
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=13)> _
        Public FileNamse As String
    End Structure

    ''' <summary>
    ''' Block read answer: the header, an EOF flag, the count of valid bytes and a fixed data area
    ''' of BLOCK_SIZE_MAX bytes. Real answers vary in length, so CopyFileTo pads the received array
    ''' before laying this structure over it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure TFileRead
        <MarshalAs(UnmanagedType.U1)> _
        Public PackedId As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
        Public Command() As Byte
        <MarshalAs(UnmanagedType.U1)> _
        Public Reserved As Byte
        <MarshalAs(UnmanagedType.U1)> _
        Public Result As Byte
        <MarshalAs(UnmanagedType.U1)> _
        Public IsEOF As Byte
        <MarshalAs(UnmanagedType.U2)> _
        Public Size As UInt16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=BLOCK_SIZE_MAX)> _
        Public Data() As Byte
    End Structure

    ''' <summary>
    ''' Version answer of 20 bytes: the header plus a 15-character text, matching AnswerLen 20 of
    ''' SV.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure TSystemVersion
        <MarshalAs(UnmanagedType.U1)> _
        Public PackedId As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
        Public Command() As Byte
        <MarshalAs(UnmanagedType.U1)> _
        Public Reserved As Byte
        <MarshalAs(UnmanagedType.U1)> _
        Public Result As Byte
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=15)> _
        Public Version As String
    End Structure

    'Crc16
    Private Const STX_ETX_POLYNOMIAL As UInt16 = 33800
    Private Const STX_ETX_SEED As UInt16 = 57034   '0xDECA
    Private Const ESC As Byte = &H1B
    ''' <summary>
    ''' STX_CHAR and ETX_CHAR are the head and tail that TxRx looks for in the received text.
    ''' </summary>
    Private Const STX_CHAR As Char = Chr(&H2)
    Private Const ETX_CHAR As Char = Chr(&H3)
    'Command Identifier
    Private Enum ECOMMAND As Integer
        ''' <summary>
        ''' Values 0 to 13 serve as the Ids in the COMMAND table. GetCommand and GetCommandBytes
        ''' find rows by these Ids, so each value needs exactly one row.
        ''' </summary>
        SYSTEM_CONFIG = 0
        SET_DATETIME
        SYSTEM_VERSION
        DIR_LIST
        CHANGE_DIR
        MAKE_DIR
        REMOVE_DIR
        FILE_NEW
        FILE_OPEN
        FILE_READ_LINE
        FILE_READ_BLOCK
        FILE_WRITE_BLOCK
        FILE_CLOSE
        DELETE_FILE
    End Enum
    'Rx result
    Public Enum SETHUSB_LAST_RESULT As Integer
        RES_OK = 0
        RES_TIMEOUT
        RES_NO_COMMAND_MATCH
        RES_CRC_ERROR
    End Enum
    'command result
    Public Enum SETHUSB_RESULT As Integer
        ''' <summary>
        ''' Outcome of each public operation. RES_COMMUNICATION_ERROR covers a time-out, a checksum
        ''' failure, an answer mismatch and any device code without a mapping of its own.
        ''' </summary>
        RES_OK = 0
        RES_COMMUNICATION_ERROR
        RES_NO_DISK
        RES_NO_FILE
        RES_WRITE_ACCESS_DENIED
        RES_FILE_EXISTING
        RES_INVALID_NAME
    End Enum

    ''' <summary>
    ''' One directory entry as ReadDirectory builds it. DeleteElement reads only its Name and its
    ''' directory bit.
    ''' </summary>
    Class CFile
        Implements IComparable
        Public Name As String
        Public Size As Integer
        Public FileDateTime As DateTime
        Public Attributes As Byte
        ''' <summary>
        ''' Directories sort before files, and two entries of the same kind compare by
        ''' String.Compare on Name. Any argument that is not a CFile, Nothing included, throws
        ''' ArgumentException.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim ret As Integer = 0
            If (TypeOf obj Is CFile) Then
                Dim f As CFile = DirectCast(obj, CFile)
                If AttribDirectory Then
                    If f.AttribDirectory Then
                        ret = String.Compare(Name, f.Name)
                    Else
                        ret = -1
                    End If
                Else
                    If f.AttribDirectory Then
                        ret = 1
                    Else
                        ret = String.Compare(Name, f.Name)
                    End If
                End If
            Else
                Throw New ArgumentException("Object is not a CFile")
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Each Attrib property reads one bit of Attributes, where any nonzero masked value counts
        ''' as True, and sets or clears only that bit. For example, Attributes &amp;H21 with
        ''' AttribReadOnly set to False becomes &amp;H20.
        ''' </summary>
        Public Property AttribReadOnly() As Boolean
            Get
                If (Attributes And FILE_ATTRIB_READ_ONLY_MASK) Then
                    Return True
                End If
                Return False
            End Get
            Set(value As Boolean)
                If value Then
                    Attributes = Attributes Or FILE_ATTRIB_READ_ONLY_MASK
                Else
                    Attributes = Attributes And (Not FILE_ATTRIB_READ_ONLY_MASK)
                End If
            End Set
        End Property

        Public Property AttribHidden() As Boolean
            Get
                If (Attributes And FILE_ATTRIB_HIDDEN_MASK) Then
                    Return True
                End If
                Return False
            End Get
            Set(value As Boolean)
                If value Then
                    Attributes = Attributes Or FILE_ATTRIB_HIDDEN_MASK
                Else
                    Attributes = Attributes And (Not FILE_ATTRIB_HIDDEN_MASK)
                End If
            End Set
        End Property
        Public Property AttribSystem() As Boolean
            Get
                If (Attributes And FILE_ATTRIB_SYSTEM) Then
                    Return True
                End If
                Return False
            End Get
            Set(value As Boolean)
                If value Then
                    Attributes = Attributes Or FILE_ATTRIB_SYSTEM
                Else
                    Attributes = Attributes And (Not FILE_ATTRIB_SYSTEM)
                End If
            End Set
        End Property
        Public Property AttribVolumeLabel() As Boolean
            Get
                If (Attributes And FILE_ATTRIB_VOLUME_LABEL) Then
                    Return True
                End If
                Return False
            End Get
            Set(value As Boolean)
                If value Then
                    Attributes = Attributes Or FILE_ATTRIB_VOLUME_LABEL
                Else
                    Attributes = Attributes And (Not FILE_ATTRIB_VOLUME_LABEL)
                End If
            End Set
        End Property
        Public Property AttribDirectory() As Boolean
            Get
                If (Attributes And FILE_ATTRIB_DIR) Then
                    Return True
                End If
                Return False
            End Get
            Set(value As Boolean)
                If value Then
                    Attributes = Attributes Or FILE_ATTRIB_DIR
                Else
                    Attributes = Attributes And (Not FILE_ATTRIB_DIR)
                End If
            End Set
        End Property
        Public Property AttribArchive() As Boolean
            Get
                If (Attributes And FILE_ATTRIB_ARCHIVE) Then
                    Return True
                End If
                Return False
            End Get
            Set(value As Boolean)
                If value Then
                    Attributes = Attributes Or FILE_ATTRIB_ARCHIVE
                Else
                    Attributes = Attributes And (Not FILE_ATTRIB_ARCHIVE)
                End If
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Reports bytes done and the total during a copy. Once the device file has been opened, every
    ''' copy ends by raising this event with -1 as the value.
    ''' </summary>
    Public Event OnProgress(ByVal val As Integer, ByVal totalvalue As Integer)

    ''' <summary>
    ''' Command table searched by Id. Simple commands answer "OR" in 5 bytes, while both read
    ''' commands answer "FR" with a varying length, so their length check is skipped.
    ''' </summary>
    Private COMMAND() As CCommand = New CCommand() {New CCommand(ECOMMAND.SYSTEM_CONFIG, "SC", "OR", "System configuration", 5), _
                                                    New CCommand(ECOMMAND.SET_DATETIME, "ST", "OR", "Set date time", 5), _
                                                    New CCommand(ECOMMAND.SYSTEM_VERSION, "SV", "SV", "System version", 20), _
                                                    New CCommand(ECOMMAND.DIR_LIST, "DL", "DL", "Directory list", 27), _
                                                    New CCommand(ECOMMAND.CHANGE_DIR, "DC", "OR", "Directory change", 5), _
                                                    New CCommand(ECOMMAND.MAKE_DIR, "DM", "OR", "Directory make", 5), _
                                                    New CCommand(ECOMMAND.REMOVE_DIR, "DR", "OR", "Directory remove", 5), _
                                                    New CCommand(ECOMMAND.FILE_NEW, "FN", "OR", "File new", 5), _
                                                    New CCommand(ECOMMAND.FILE_OPEN, "FO", "OR", "File open", 5), _
                                                    New CCommand(ECOMMAND.FILE_READ_LINE, "FL", "FR", "File read line", -1), _
                                                    New CCommand(ECOMMAND.FILE_READ_BLOCK, "FB", "FR", "File read block", -1), _
                                                    New CCommand(ECOMMAND.FILE_WRITE_BLOCK, "FW", "OR", "File write block", 5), _
                                                    New CCommand(ECOMMAND.FILE_CLOSE, "FC", "OR", "File close", 5), _
                                                    New CCommand(ECOMMAND.DELETE_FILE, "FD", "OR", "File delete", 5)}
    ''' <summary>
    ''' Id placed in front of each outgoing frame; it cycles through the ASCII digits '1' to '9'.
    ''' </summary>
    Private mPacketId As Byte = Asc("1"c)
    ''' <summary>
    ''' Packet id of the last answer that passed SendReceive's checks, read from the protocol
    ''' object. CopyFileTo uses it to spot repeated or out-of-order blocks.
    ''' </summary>
    Private mRxPacketId As Byte
    Private mPort As CommPort
    ''' <summary>
    ''' The same object as mPort, typed as SerialPort for Read, Write and InsertDatalog.
    ''' </summary>
    Private mSerialport As SerialPort
    Private mStxEtxProtocol As StxEtxProtocol
    ''' <summary>
    ''' The copy loops check this flag before each block. StopProcess sets it, and each copy resets
    ''' it to False when it starts.
    ''' </summary>
    Private mStopProcess As Boolean
    Private mBlockSize As Integer = BLOCK_SIZE
    Private mRxTimeout As Double = RX_TIMEOUT

    Public Property StopProcess() As Boolean
        Get
            Return Me.mStopProcess
        End Get
        Set(ByVal value As Boolean)
            mStopProcess = value
        End Set
    End Property


    ''' <summary>
    ''' Sent to the device as a two-byte count, low byte first, so a usable value fits in 16 bits. A
    ''' read block lands in a data area of BLOCK_SIZE_MAX bytes.
    ''' </summary>
    Public Property BlockSize() As Integer
        Get
            Return mBlockSize
        End Get
        Set(ByVal value As Integer)
            mBlockSize = value
        End Set
    End Property

    ''' <summary>
    ''' Seconds of inactivity TxRx waits for more data before it retries, measured with
    ''' DateAndTime.Timer.
    ''' </summary>
    Public Property RxTimeout() As Double
        Get
            Return mRxTimeout
        End Get
        Set(ByVal value As Double)
            mRxTimeout = value
        End Set
    End Property


    ''' <summary>
    ''' The port must be a SerialPort, or CType throws. The protocol object exposes the packet id of
    ''' the last decoded frame, which SendReceive reads after each decode.
    ''' </summary>
    Public Sub New(ByVal port As CommPort)
        mPort = port
        mSerialport = CType(mPort, SerialPort)
        mStxEtxProtocol = New StxEtxProtocol(STX_ETX_POLYNOMIAL, STX_ETX_SEED, New Byte() {ESC})
    End Sub

    ''' <summary>
    ''' Finds the table row for cmd_id and returns its answer code or its command code as ASCII
    ''' bytes. Returns Nothing when no row has that Id.
    ''' </summary>
    Private Function GetCommandBytes(ByVal cmd_id As ECOMMAND, ByVal answer As Boolean) As Byte()
        Dim str As String = ""
        Dim cmd() As Byte = Nothing

        For Each c As CCommand In COMMAND
            If cmd_id = c.Id Then
                If answer Then
                    str = c.StrAnswer
                Else
                    str = c.StrCommand
                End If
                Exit For
            End If
        Next

        If str <> "" Then
            ReDim cmd(str.Length - 1)
            For k = 0 To str.Length - 1
                cmd(k) = Asc(str.Chars(k))
            Next
        End If

        Return cmd
    End Function

    ''' <summary>
    ''' Builds the command prefix: the code bytes plus one zero byte, so "FO" becomes {'F','O',0},
    ''' three bytes in all. Callers append parameters after it; an unknown Id gives Nothing.
    ''' </summary>
    Private Function MakeCommand(ByVal cmd_id As ECOMMAND) As Byte()
        Dim tmp() As Byte = Me.GetCommandBytes(cmd_id, False)
        Dim cmd() As Byte = Nothing
        If Not (tmp Is Nothing) Then
            ' The ReDim bound equals the code length, which adds one element; after the loop k
            ' equals tmp.Length and points at that last slot for the zero.
            ReDim cmd(tmp.Length)
            Dim k As Integer
            For k = 0 To tmp.Length - 1
                cmd(k) = tmp(k)
            Next
            cmd(k) = 0
        End If

        Return cmd
    End Function

    ''' <summary>
    ''' Returns the table row for cmd_id, or Nothing when none matches; MatchCommandAnswer reads
    ''' AnswerLen from it.
    ''' </summary>
    Private Function GetCommand(ByVal cmd_id As ECOMMAND) As CCommand
        Dim str As String = ""
        Dim cmd As CCommand = Nothing

        For Each c As CCommand In COMMAND
            If cmd_id = c.Id Then
                cmd = c
                Exit For
            End If
        Next

        Return cmd
    End Function


    ''' <summary>
    ''' Sends one request and returns the raw answer frame, from STX to ETX, as bytes. Returns
    ''' Nothing after NUM_RETRY attempts without a complete frame. With rxonly it writes nothing and
    ''' only listens, which CopyFileTo uses to catch a further answer to an earlier request.
    ''' </summary>
    Private Function TxRx(ByVal tosend() As Byte, Optional ByVal logdata As Boolean = False, Optional ByVal rxonly As Boolean = False) As Byte()
        Dim str_resp As String = ""
        Dim tmp As String = ""
        Dim data_ready As Boolean = False
        Dim startime As Double
        Dim acc_received As Boolean = False
        Dim retry_trasm As Integer = NUM_RETRY
        Dim rxdata() As Byte = Nothing
        ' One byte longer than the payload, to hold the packet id in front.
        Dim txbuffer((tosend.Length)) As Byte

        Dim k As Integer = 1
        ' The id is copied before the counter moves on, and in rxonly mode the counter stays where
        ' it is. After '9' the next id is '1'.
        txbuffer(0) = Me.mPacketId
        If Not rxonly Then
            mPacketId += 1
            If mPacketId > Asc("9"c) Then
                mPacketId = Asc("1"c)
            End If
        End If
        For i As Integer = 0 To tosend.Length - 1
            txbuffer(k) = tosend(i)
            k += 1
        Next

        ' Encoded once, so every retry writes the identical frame, packet id included.
        Dim f() As Byte = mStxEtxProtocol.EncodeMessage(txbuffer)

        Do While (Not acc_received And retry_trasm > 0)
            str_resp = ""
            If Not rxonly Then
                mSerialport.Write(f)
            End If
            ' Timer counts seconds since midnight. It restarts on every nonempty read, so the
            ' time-out measures silence rather than total time.
            startime = DateAndTime.Timer
            data_ready = False
            Do While (Not data_ready)
                tmp = mSerialport.Read()
                If tmp <> "" Then
                    startime = DateAndTime.Timer
                    ' Anything after the first ETX in a chunk is dropped. The frame counts as
                    ' complete only when that chunk ends with ETX and the collected text starts
                    ' with STX; text that does not start with STX keeps waiting until the
                    ' time-out.
                    Dim index As Integer = tmp.IndexOf(ETX_CHAR)
                    If index >= 0 Then
                        tmp = tmp.Substring(0, index + 1)
                    End If
                    str_resp = str_resp & tmp
                    If tmp.EndsWith(ETX_CHAR) Then
                        'has received the tail
                        If str_resp.StartsWith(STX_CHAR) Then
                            acc_received = True
                            data_ready = True
                        End If
                    End If
                End If
                If Not data_ready Then
                    If Math.Abs(DateAndTime.Timer - startime) > mRxTimeout Then
                        data_ready = True
                    End If
                End If
            Loop
            ' A failed attempt uses up one retry and pauses 100 ms. The next pass clears the
            ' collected text and writes the frame again.
            If Not acc_received Then
                retry_trasm -= 1
                Threading.Thread.Sleep(100)
            End If
        Loop

        If acc_received Then
            ' Each character becomes one byte; CByte throws OverflowException for a character code
            ' above 255.
            ReDim rxdata(str_resp.Length - 1)
            For i As Integer = 0 To str_resp.Length - 1
                rxdata(i) = CByte(AscW(str_resp.Chars(i)))
            Next
        End If

        Return rxdata
    End Function

    ''' <summary>
    ''' Runs TxRx, decodes the frame, trims the result to the decoded length and checks its code and
    ''' length. Only on success does it replace rx and update mRxPacketId. Each failure is written
    ''' to the port's data log and reported as RES_COMMUNICATION_ERROR, and rx keeps whatever it
    ''' held before.
    ''' </summary>
    Private Function SendReceive(ByVal tx() As Byte, ByVal cmd As ECOMMAND, ByRef rx() As Byte, Optional ByVal logdata As Boolean = False, Optional ByVal rxonly As Boolean = False) As SETHUSB_RESULT
        Dim res As SETHUSB_RESULT
        Dim ans() As Byte = Me.TxRx(tx, logdata, rxonly)
        If Not ans Is Nothing AndAlso ans.Length > 0 Then
            ' Buffer sized to the whole frame; rx_len tells how much of it DecodeMessage filled,
            ' and the ReDim below trims to that.
            Dim arx() As Byte = New Byte(ans.Length - 1) {}
            Dim rx_len As Integer = 0
            If Me.mStxEtxProtocol.DecodeMessage(ans, ans.Length, arx, rx_len) Then
                ReDim Preserve arx(rx_len - 1)
                If MatchCommandAnswer(arx, cmd) Then
                    res = SETHUSB_RESULT.RES_OK
                    rx = arx
                    mRxPacketId = mStxEtxProtocol.RxPacketId
                Else
                    res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
                    mSerialport.InsertDatalog("COMMAND MISMATCH" & vbCrLf)
                End If
            Else
                res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
                mSerialport.InsertDatalog("CHECKSUM ERROR" & vbCrLf)
            End If
        Else
            res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
            mSerialport.InsertDatalog("TIME-OUT" & vbCrLf)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Byte 0 of a decoded answer is the packet id, so the expected code is compared from byte 1.
    ''' When the row's AnswerLen is positive, the total length must equal it: an "OR" answer passes
    ''' with 5 bytes and fails with 6, and -1 skips this check.
    ''' </summary>
    Private Function MatchCommandAnswer(ByVal rx() As Byte, ByVal cmd As ECOMMAND) As Boolean
        Dim chk() As Byte = Me.GetCommandBytes(cmd, True)
        Dim b As Boolean = True
        Dim i As Integer = 1
        For k = 0 To chk.Length - 1
            If rx(i) <> chk(k) Then
                b = False
                Exit For
            End If
            i += 1
        Next
        If b Then
            Dim c As CCommand = Me.GetCommand(cmd)
            If c.AnswerLen > 0 Then
                If c.AnswerLen <> rx.Length Then
                    b = False
                End If
            End If
        End If
        Return b
    End Function

    ''' <summary>
    ''' Sends the same DL request over and over, and each answer carries one entry. The loop ends on
    ''' disk-not-ready (RES_NO_DISK), on a communication failure, or at the first other non-success
    ''' code, where res stays RES_OK. Entries gathered before a failure are still returned, and the
    ''' list is Nothing when no entry arrived.
    ''' </summary>
    Public Function ReadDirectory(ByRef res As SETHUSB_RESULT) As List(Of CFile)
        Dim cmd() As Byte = Me.MakeCommand(ECOMMAND.DIR_LIST)
        Dim cont As Boolean = True
        Dim dirlist As List(Of CFile) = Nothing
        Do While (cont)
            Dim rxdata() As Byte = Nothing
            ' Each pass goes through TxRx again, so each repeat carries a new packet id.
            res = Me.SendReceive(cmd, ECOMMAND.DIR_LIST, rxdata)
            If res = SETHUSB_RESULT.RES_OK Then
                ' Pinning gives PtrToStructure a fixed address, and the handle is freed right
                ' after the copy. The DL length check guarantees 27 bytes, the size of TFileData.
                Dim ptr As GCHandle = GCHandle.Alloc(rxdata, GCHandleType.Pinned)
                Dim fdata As New TFileData
                Dim l As Integer = Marshal.SizeOf(fdata)
                fdata = DirectCast(Marshal.PtrToStructure(ptr.AddrOfPinnedObject(), fdata.GetType()), TFileData)
                ptr.Free()
                Select Case fdata.Result
                    Case RES_DISK_NOT_READY
                        'no disk
                        res = SETHUSB_RESULT.RES_NO_DISK
                        cont = False
                    Case RES_SUCCESS
                        Dim cf As New CFile
                        cf.Name = fdata.FileNamse
                        cf.Size = fdata.FileSize
                        cf.Attributes = fdata.Atrib
                        'date
                        Dim day As Integer = fdata.FileDate
                        day = day And &H1F
                        Dim month As Integer = fdata.FileDate
                        month \= &H20
                        month = month And &HF
                        Dim year As Integer = fdata.FileDate
                        year \= &H200
                        year = year And &H3F
                        year += 1980
                        'time
                        Dim sec As Integer = fdata.FileTime
                        sec = sec And &H1F
                        sec *= 2
                        Dim min As Integer = fdata.FileTime
                        min \= &H20
                        min = min And &H3F
                        Dim hour As Integer = fdata.FileTime
                        hour \= &H800
                        hour = hour And &H1F

                        ' DateTime throws for a combination it rejects, such as a zero month or
                        ' day from an empty date word. The entry then gets DateTime(0), and the
                        ' listing goes on.
                        Try
                            Dim dt As New DateTime(year, month, day, hour, min, sec)
                            cf.FileDateTime = dt
                        Catch ex As Exception
                            cf.FileDateTime = New DateTime(0)
                        End Try

                        If dirlist Is Nothing Then
                            dirlist = New List(Of CFile)
                        End If
                        dirlist.Add(cf)
                    Case Else
                        cont = False
                End Select
            Else
                cont = False
            End If
        Loop
        Return dirlist
    End Function

    ''' <summary>
    ''' Opens a device file for the block reads or writes that follow; the copy methods call it
    ''' first and send FILE_CLOSE when they are done. Only success, disk-not-ready and not-found are
    ''' told apart, and any other device code becomes RES_COMMUNICATION_ERROR.
    ''' </summary>
    Public Function OpenFile(ByVal filename As String) As SETHUSB_RESULT
        Dim cmd() As Byte = Me.MakeCommand(ECOMMAND.FILE_OPEN)
        Dim index As Integer = cmd.Length
        If filename.Length > 13 Then
            filename = filename.Substring(0, 13)
        End If
        ' With the 3-byte command, the upper bound becomes 15, so bytes 3..15 form a 13-byte name
        ' field. A name longer than 13 characters is cut to fit.
        ReDim Preserve cmd(cmd.Length + 12)
        Dim k As Integer
        For k = 0 To filename.Length - 1
            cmd(index) = AscW(filename(k))
            index += 1
        Next
        ' The padding goes on from where the name stopped. For "DATA.TXT", k runs from 8 to 12 and
        ' writes five zeros, leaving index at 16, the array's length; a 13-character name skips
        ' this loop.
        For k = k To 12
            cmd(index) = 0
            index += 1
        Next

        Dim res As SETHUSB_RESULT
        Dim rx() As Byte = Nothing
        res = Me.SendReceive(cmd, ECOMMAND.FILE_OPEN, rx)
        If res = SETHUSB_RESULT.RES_OK Then
            ' The "FO" answer passed the 5-byte length check, so the array exactly covers
            ' TOperationResult.
            Dim ptr As GCHandle = GCHandle.Alloc(rx, GCHandleType.Pinned)
            Dim rdata As New TOperationResult
            rdata = DirectCast(Marshal.PtrToStructure(ptr.AddrOfPinnedObject(), rdata.GetType()), TOperationResult)
            ptr.Free()
            Select Case rdata.Result
                Case RES_SUCCESS
                    res = SETHUSB_RESULT.RES_OK
                Case RES_DISK_NOT_READY
                    'no disk
                    res = SETHUSB_RESULT.RES_NO_DISK
                Case RES_FILE_NOT_FOUND
                    'no file
                    res = SETHUSB_RESULT.RES_NO_FILE
                Case Else
                    res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
            End Select
        End If
        Return res
    End Function


    ''' <summary>
    ''' Copies device file filename into local file dest, reading blocks of BlockSize bytes until
    ''' the device flags EOF. Returns RES_OK even when stopped through StopProcess. In that case,
    ''' and on any failure after the open, dest is deleted. size only feeds OnProgress.
    ''' </summary>
    Public Function CopyFileTo(ByVal filename As String, ByVal dest As String, ByVal size As Integer) As SETHUSB_RESULT
        mStopProcess = False
        ' dest is created or truncated before the device is contacted. If OpenFile fails, the
        ' method returns with this file left in place, and the Finally block closes it.
        Dim fs As System.IO.FileStream = System.IO.File.Open(dest, IO.FileMode.Create)
        Try
            Dim res As SETHUSB_RESULT = Me.OpenFile(filename)
            If res = SETHUSB_RESULT.RES_OK Then
                Dim cmd() As Byte = Me.MakeCommand(ECOMMAND.FILE_READ_BLOCK)
                Dim index As Integer = cmd.Length
                ' Appends the requested block size as two bytes, low byte first: 150 gives 150, 0
                ' and 600 gives 88, 2.
                ReDim Preserve cmd(cmd.Length + 1)
                cmd(index) = CByte(Me.mBlockSize And &HFF)
                index += 1
                cmd(index) = CByte((Me.mBlockSize >> 8) And &HFF)
                index += 1
                Dim cont As Boolean = True
                Dim bytes_copied As Integer = 0
                Dim rx() As Byte = Nothing
                ' Sequence tracking over the answers' packet ids. last_good_seq is the id the next
                ' new block must carry (0 until the first block sets it), and bad_seq is the id of
                ' the block before it. error_transmission counts the repeats seen, and first_seq
                ' is the digit the ids wrap to after '9'.
                Dim last_good_seq As Byte = 0
                Dim bad_seq As Byte = 0
                Dim error_transmission As Integer = 0
                Dim first_seq As Byte = Asc("1"c)
                Do While cont AndAlso res = SETHUSB_RESULT.RES_OK AndAlso Not Me.mStopProcess
                    ' While repeats are being counted, the request is not sent again; TxRx only
                    ' listens for the next answer.
                    res = Me.SendReceive(cmd, ECOMMAND.FILE_READ_BLOCK, rx, False, IIf(error_transmission > 0, True, False))
                    If res = SETHUSB_RESULT.RES_OK Then
                        ' Read answers vary in length, so the array is extended with zeros to past
                        ' SizeOf(TFileRead) before the overlay. Bytes beyond the real answer read
                        ' as zero.
                        ReDim Preserve rx(Marshal.SizeOf(GetType(TFileRead)))
                        Dim rdata As New TFileRead
                        Dim ptr As GCHandle = GCHandle.Alloc(rx, GCHandleType.Pinned)
                        rdata = DirectCast(Marshal.PtrToStructure(ptr.AddrOfPinnedObject(), rdata.GetType()), TFileRead)
                        ptr.Free()
                        If rdata.Size > 0 Then
                            ' If the device numbers from '0', '0' becomes the wrap target.
                            If Me.mRxPacketId = Asc("0"c) Then
                                first_seq = Me.mRxPacketId
                            End If
                            ' Unless a repeat is being handled, each new answer moves the expected
                            ' id on by one. For example, a first block with id '3' sets
                            ' last_good_seq to '3'. The next answer is then expected with '4',
                            ' with bad_seq '3', and after '9' the expected id wraps to first_seq.
                            If last_good_seq = 0 Then
                                last_good_seq = Me.mRxPacketId
                            ElseIf error_transmission = 0 Then
                                bad_seq = last_good_seq
                                last_good_seq += 1
                                If last_good_seq > Asc("9"c) Then
                                    last_good_seq = first_seq
                                End If
                            End If
                            ' Only a block with the expected id is written to dest, using
                            ' rdata.Size bytes of the data area.
                            If Me.mRxPacketId = last_good_seq Then
                                fs.Write(rdata.Data, 0, rdata.Size)
                                bytes_copied += rdata.Size
                                error_transmission = 0
                                RaiseEvent OnProgress(bytes_copied, size)
                            Else
                                ' An answer that repeats the previous id is counted and skipped.
                                ' After more than NUM_RETRY of them the counter drops back to 0,
                                ' so the next pass sends the request again and moves the expected
                                ' id on once more. Any other id aborts with
                                ' RES_COMMUNICATION_ERROR.
                                If Me.mRxPacketId = bad_seq Then
                                    error_transmission += 1
                                    If error_transmission > NUM_RETRY Then
                                        error_transmission = 0
                                    End If
                                Else
                                    res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
                                End If
                            End If
                        ElseIf rdata.IsEOF = 0 Then
                            ' An empty block without the EOF flag counts as a protocol error,
                            ' while an empty block with the flag simply ends the copy.
                            res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
                        End If
                        ' EOF is checked after the block's data was written, so a final answer can
                        ' carry both data and the flag.
                        If rdata.IsEOF > 0 Then
                            cont = False
                        End If
                    End If
                Loop
                If res = SETHUSB_RESULT.RES_OK Then
                    If Not Me.mStopProcess Then
                        RaiseEvent OnProgress(size, size)
                    End If
                End If
                ' dest is closed before the delete below. The Finally block closes it again, which
                ' FileStream allows.
                fs.Close()
                cmd = Me.MakeCommand(ECOMMAND.FILE_CLOSE)
                rx = Nothing
                ' The result of the close answer is not checked; the copy's outcome stays in res.
                Me.SendReceive(cmd, ECOMMAND.FILE_CLOSE, rx)

                If (Me.mStopProcess OrElse (res <> SETHUSB_RESULT.RES_OK)) AndAlso System.IO.File.Exists(dest) Then
                    Try
                        System.IO.File.Delete(dest)
                    Catch ex As Exception

                    End Try
                End If
                ' -1 tells OnProgress handlers the operation is over. On success it follows the
                ' full-size report.
                RaiseEvent OnProgress(-1, size)
            End If
            Return res
        Finally
            fs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates a new device file, packing the name as OpenFile does: cut to 13 characters and
    ''' zero-padded to 13 bytes. Besides the OpenFile results, it reports an existing file or an
    ''' invalid name.
    ''' </summary>
    Public Function CreateFile(ByVal filename As String) As SETHUSB_RESULT
        Dim cmd() As Byte = Me.MakeCommand(ECOMMAND.FILE_NEW)
        Dim rx() As Byte = Nothing
        Dim index As Integer = cmd.Length
        If filename.Length > 13 Then
            filename = filename.Substring(0, 13)
        End If
        ReDim Preserve cmd(cmd.Length + 12)
        Dim k As Integer
        For k = 0 To filename.Length - 1
            cmd(index) = AscW(filename(k))
            index += 1
        Next
        For k = k To 12
            cmd(index) = 0
            index += 1
        Next
        Dim res As SETHUSB_RESULT
        res = Me.SendReceive(cmd, ECOMMAND.FILE_NEW, rx)
        If res = SETHUSB_RESULT.RES_OK Then
            Dim ptr As GCHandle = GCHandle.Alloc(rx, GCHandleType.Pinned)
            Dim rdata As New TOperationResult
            rdata = DirectCast(Marshal.PtrToStructure(ptr.AddrOfPinnedObject(), rdata.GetType()), TOperationResult)
            ptr.Free()
            Select Case rdata.Result
                Case RES_SUCCESS
                    res = SETHUSB_RESULT.RES_OK
                Case RES_DISK_NOT_READY
                    'no disk
                    res = SETHUSB_RESULT.RES_NO_DISK
                Case RES_FILE_NOT_FOUND
                    'no file
                    res = SETHUSB_RESULT.RES_NO_FILE
                Case RES_FILE_EXISTING
                    res = SETHUSB_RESULT.RES_FILE_EXISTING
                Case RES_INVALID_NAME
                    res = SETHUSB_RESULT.RES_INVALID_NAME
                Case Else
                    res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
            End Select
        End If
        Return res
    End Function

    ''' <summary>
    ''' Copies local file full_filename to the device. It picks a device name, creates and opens the
    ''' file, writes the data in BlockSize pieces, then closes it. When stopped through StopProcess
    ''' after a clean close, it deletes the partial device file and returns RES_OK.
    ''' </summary>
    Public Function CopyFileFrom(ByVal full_filename As String, Optional ByVal new_name As String = "") As SETHUSB_RESULT
        mStopProcess = False
        Dim fileinfo As New IO.FileInfo(full_filename)
        Dim res As SETHUSB_RESULT

        Dim longPath As String = full_filename

        ' The first try uses 100 characters. When that is too small, GetShortPathName returns the
        ' size it needs, terminator included, and the call is repeated with a buffer of that size.
        Dim shortPath As New StringBuilder(100)

        Dim short_len As Integer = GetShortPathName(longPath, shortPath, shortPath.Capacity)
        If short_len > shortPath.Capacity Then
            shortPath = New StringBuilder(short_len)
            short_len = GetShortPathName(longPath, shortPath, shortPath.Capacity)
        End If
        ' Lacking a usable short path is fatal only when new_name is empty; with new_name the
        ' short path is not needed.
        If (short_len = 0 OrElse short_len > shortPath.Capacity) AndAlso new_name = "" Then
            Return SETHUSB_RESULT.RES_INVALID_NAME
        End If
        Dim short_name As String = shortPath.ToString()
        ' The device name is the last segment of the short path unless new_name replaces it;
        ' CreateFile and OpenFile cut either one to 13 characters.
        Dim p() As String = short_name.Split("\")
        Dim name As String = p(p.Length - 1)
        If new_name <> "" Then
            name = new_name
        End If

        res = CreateFile(name)

        If res = SETHUSB_RESULT.RES_OK Then
            res = Me.OpenFile(name)
            If res = SETHUSB_RESULT.RES_OK Then
                Dim fs As IO.FileStream = fileinfo.OpenRead()
                Dim size As Integer = fs.Length
                Dim packet_size As Integer
                Dim pos As Integer = 0
                Dim cmd() As Byte
                Dim rx() As Byte = Nothing
                Try
                    Do While pos < size AndAlso res = SETHUSB_RESULT.RES_OK AndAlso Not Me.mStopProcess
                        cmd = Me.MakeCommand(ECOMMAND.FILE_WRITE_BLOCK)
                        Dim index As Integer = cmd.Length
                        ' The last block is shorter: 400 bytes with BlockSize 150 go out as blocks
                        ' of 150, 150 and 100.
                        If (size - pos) >= Me.mBlockSize Then
                            packet_size = Me.mBlockSize
                        Else
                            packet_size = (size - pos)
                        End If
                        ' Adds two count bytes plus the data; the ReDim bound is one below the new
                        ' length. With the 3-byte prefix and 150 data bytes, the request is 155
                        ' bytes long.
                        ReDim Preserve cmd(cmd.Length + 1 + packet_size)
                        cmd(index) = CByte(packet_size And &HFF)
                        index += 1
                        cmd(index) = CByte((packet_size >> 8) And &HFF)
                        index += 1
                        For k As Integer = 0 To packet_size - 1
                            ' Bytes are taken from the stream before the device answers; a refused
                            ' block ends the loop anyway.
                            cmd(index) = CByte(fs.ReadByte)
                            index += 1
                        Next
                        res = Me.SendReceive(cmd, ECOMMAND.FILE_WRITE_BLOCK, rx)
                        If res = SETHUSB_RESULT.RES_OK Then
                            Dim ptr As GCHandle = GCHandle.Alloc(rx, GCHandleType.Pinned)
                            Dim rdata As New TOperationResult
                            rdata = DirectCast(Marshal.PtrToStructure(ptr.AddrOfPinnedObject(), rdata.GetType()), TOperationResult)
                            ptr.Free()
                            ' pos moves on only on a success code, and a refused block turns res
                            ' into an error. No block is sent twice at this level; resends happen
                            ' only inside TxRx.
                            If rdata.Result = RES_SUCCESS Then
                                pos += packet_size
                                RaiseEvent OnProgress(pos, size)
                            Else
                                Select Case rdata.Result
                                    Case RES_DISK_NOT_READY
                                        'no disk
                                        res = SETHUSB_RESULT.RES_NO_DISK
                                    Case RES_WRITE_ACCESS_DENIED
                                        res = SETHUSB_RESULT.RES_WRITE_ACCESS_DENIED
                                    Case Else
                                        res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
                                End Select
                            End If
                        End If
                    Loop
                Finally
                    ' The local file is closed even if an exception leaves the loop.
                    fs.Close()
                End Try
                cmd = Me.MakeCommand(ECOMMAND.FILE_CLOSE)
                ' The close is sent after every successful open. Its failure counts only when all
                ' writes had succeeded.
                Dim close_res As SETHUSB_RESULT = Me.SendReceive(cmd, ECOMMAND.FILE_CLOSE, rx)
                If res = SETHUSB_RESULT.RES_OK Then
                    res = close_res
                End If
                If res = SETHUSB_RESULT.RES_OK Then
                    ' When stopped, DeleteElement removes the half-written device file. A new
                    ' CFile has Attributes 0, so DELETE_FILE is chosen, and the result of the
                    ' delete is ignored.
                    If Me.mStopProcess Then
                        Dim f As New CFile
                        f.Name = name
                        Me.DeleteElement(f)
                    Else
                        RaiseEvent OnProgress(size, size)
                    End If
                End If
                RaiseEvent OnProgress(-1, size)
            End If
        End If

        Return res
    End Function


    ''' <summary>
    ''' Sends "DC" with the directory name in a 13-byte zero-padded field. The name is not shortened
    ''' here, so it must have at most 13 characters to fit the array.
    ''' </summary>
    Public Function ChangeDir(ByVal dirname As String) As SETHUSB_RESULT
        Dim cmd() As Byte = Me.MakeCommand(ECOMMAND.CHANGE_DIR)
        Dim rx() As Byte = Nothing
        Dim index As Integer = cmd.Length
        ReDim Preserve cmd(cmd.Length + 12)
        Dim k As Integer
        For k = 0 To dirname.Length - 1
            cmd(index) = AscW(dirname(k))
            index += 1
        Next
        For k = k To 12
            cmd(index) = 0
            index += 1
        Next
        Dim res As SETHUSB_RESULT
        res = Me.SendReceive(cmd, ECOMMAND.CHANGE_DIR, rx)
        If res = SETHUSB_RESULT.RES_OK Then
            Dim ptr As GCHandle = GCHandle.Alloc(rx, GCHandleType.Pinned)
            Dim rdata As New TOperationResult
            rdata = DirectCast(Marshal.PtrToStructure(ptr.AddrOfPinnedObject(), rdata.GetType()), TOperationResult)
            ptr.Free()
            Select Case rdata.Result
                Case RES_SUCCESS
                    res = SETHUSB_RESULT.RES_OK
                Case RES_DISK_NOT_READY
                    'no disk
                    res = SETHUSB_RESULT.RES_NO_DISK
                Case RES_FILE_NOT_FOUND
                    'no dir
                    res = SETHUSB_RESULT.RES_NO_FILE
                Case RES_WRITE_ACCESS_DENIED
                    'write error
                    res = SETHUSB_RESULT.RES_WRITE_ACCESS_DENIED
                Case Else
                    res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
            End Select
        End If

        Return res
    End Function

    ''' <summary>
    ''' Removes a directory with REMOVE_DIR when the element's directory bit is set, and a file with
    ''' DELETE_FILE otherwise. Name is not shortened, so like ChangeDir it must fit the 13-byte
    ''' field.
    ''' </summary>
    Public Function DeleteElement(ByVal element As CFile) As SETHUSB_RESULT
        Dim cmd_type As ECOMMAND
        If element.AttribDirectory Then
            cmd_type = ECOMMAND.REMOVE_DIR
        Else
            cmd_type = ECOMMAND.DELETE_FILE
        End If
        Dim cmd() As Byte = Me.MakeCommand(cmd_type)
        Dim rx() As Byte = Nothing
        Dim index As Integer = cmd.Length
        ReDim Preserve cmd(cmd.Length + 12)
        Dim k As Integer
        For k = 0 To element.Name.Length - 1
            cmd(index) = AscW(element.Name(k))
            index += 1
        Next
        For k = k To 12
            cmd(index) = 0
            index += 1
        Next
        Dim res As SETHUSB_RESULT
        res = Me.SendReceive(cmd, cmd_type, rx)
        If res = SETHUSB_RESULT.RES_OK Then
            Dim ptr As GCHandle = GCHandle.Alloc(rx, GCHandleType.Pinned)
            Dim rdata As New TOperationResult
            rdata = DirectCast(Marshal.PtrToStructure(ptr.AddrOfPinnedObject(), rdata.GetType()), TOperationResult)
            ptr.Free()
            Select Case rdata.Result
                Case RES_SUCCESS
                    res = SETHUSB_RESULT.RES_OK
                Case RES_DISK_NOT_READY
                    'no disk
                    res = SETHUSB_RESULT.RES_NO_DISK
                Case RES_FILE_NOT_FOUND
                    'no file
                    res = SETHUSB_RESULT.RES_NO_FILE
                Case RES_WRITE_ACCESS_DENIED
                    'write error
                    res = SETHUSB_RESULT.RES_WRITE_ACCESS_DENIED
                Case Else
                    res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
            End Select
        End If

        Return res
    End Function


    ''' <summary>
    ''' Creates a device directory. The name is cut to 12 characters, so the 13-byte field always
    ''' ends with a zero, and spaces become underscores: "My Data Folder" is sent as "My_Data_Fold".
    ''' </summary>
    Public Function CreateDirectory(ByVal dirname As String) As SETHUSB_RESULT
        Dim cmd() As Byte = Me.MakeCommand(ECOMMAND.MAKE_DIR)
        Dim rx() As Byte = Nothing
        Dim index As Integer = cmd.Length
        Dim k As Integer
        Dim name As String = dirname
        If name.Length > 12 Then
            name = name.Substring(0, 12)
        End If
        name = name.Replace(" ", "_")
        ReDim Preserve cmd(cmd.Length + 12)
        For k = 0 To name.Length - 1
            cmd(index) = AscW(name(k))
            index += 1
        Next
        For k = k To 12
            cmd(index) = 0
            index += 1
        Next
        Dim res As SETHUSB_RESULT
        res = Me.SendReceive(cmd, ECOMMAND.MAKE_DIR, rx)
        If res = SETHUSB_RESULT.RES_OK Then
            Dim ptr As GCHandle = GCHandle.Alloc(rx, GCHandleType.Pinned)
            Dim rdata As New TOperationResult
            rdata = DirectCast(Marshal.PtrToStructure(ptr.AddrOfPinnedObject(), rdata.GetType()), TOperationResult)
            ptr.Free()
            Select Case rdata.Result
                Case RES_SUCCESS
                    res = SETHUSB_RESULT.RES_OK
                Case RES_DISK_NOT_READY
                    'no disk
                    res = SETHUSB_RESULT.RES_NO_DISK
                Case RES_FILE_NOT_FOUND
                    'no dir
                    res = SETHUSB_RESULT.RES_NO_FILE
                Case RES_WRITE_ACCESS_DENIED
                    'write error
                    res = SETHUSB_RESULT.RES_WRITE_ACCESS_DENIED
                Case RES_FILE_EXISTING
                    res = SETHUSB_RESULT.RES_FILE_EXISTING
                Case RES_INVALID_NAME
                    res = SETHUSB_RESULT.RES_INVALID_NAME
                Case Else
                    res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
            End Select
        End If
        Return res
    End Function


    ''' <summary>
    ''' Asks the device for its version text. Version is assigned only when the device reports
    ''' success; otherwise the caller's value is left unchanged.
    ''' </summary>
    Public Function GetVersion(ByRef Version As String) As SETHUSB_RESULT
        Dim cmd() As Byte = Me.MakeCommand(ECOMMAND.SYSTEM_VERSION)
        Dim res As SETHUSB_RESULT
        Dim rx() As Byte = Nothing
        res = Me.SendReceive(cmd, ECOMMAND.SYSTEM_VERSION, rx)
        If res = SETHUSB_RESULT.RES_OK Then
            Dim ptr As GCHandle = GCHandle.Alloc(rx, GCHandleType.Pinned)
            Dim rdata As New TSystemVersion
            rdata = DirectCast(Marshal.PtrToStructure(ptr.AddrOfPinnedObject(), rdata.GetType()), TSystemVersion)
            ptr.Free()
            Select Case rdata.Result
                Case RES_SUCCESS
                    res = SETHUSB_RESULT.RES_OK
                    Version = rdata.Version
                Case Else
                    res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
            End Select
        End If
        Return res
    End Function


    ''' <summary>
    ''' Sends the clock setting as "ST" and a zero byte, then the year as two bytes low first, then
    ''' month, day, hour, minute and second one byte each, ten bytes in all. A year of 2000 goes out
    ''' as 208, 7. Only RES_OK or RES_COMMUNICATION_ERROR comes back.
    ''' </summary>
    Public Function SetTime(ByVal dt As DateTime) As SETHUSB_RESULT
        Dim cmd() As Byte = Me.MakeCommand(ECOMMAND.SET_DATETIME)
        Dim rx() As Byte = Nothing
        Dim ind As Integer = cmd.Length
        ' A bound of the prefix length plus 6 adds seven elements, one per field.
        ReDim Preserve cmd(cmd.Length + 6)
        Dim year As Integer = dt.Year
        Dim month As Integer = dt.Month
        Dim day As Integer = dt.Day
        Dim hour As Integer = dt.Hour
        Dim minute As Integer = dt.Minute
        Dim second As Integer = dt.Second
        cmd(ind) = CByte(year And &HFF)
        ind += 1
        cmd(ind) = CByte((year >> 8) And &HFF)
        ind += 1
        cmd(ind) = CByte(month)
        ind += 1
        cmd(ind) = CByte(day)
        ind += 1
        cmd(ind) = CByte(hour)
        ind += 1
        cmd(ind) = CByte(minute)
        ind += 1
        cmd(ind) = CByte(second)
        ind += 1

        Dim res As SETHUSB_RESULT
        res = Me.SendReceive(cmd, ECOMMAND.SET_DATETIME, rx)
        If res = SETHUSB_RESULT.RES_OK Then
            Dim ptr As GCHandle = GCHandle.Alloc(rx, GCHandleType.Pinned)
            Dim rdata As New TOperationResult
            rdata = DirectCast(Marshal.PtrToStructure(ptr.AddrOfPinnedObject(), rdata.GetType()), TOperationResult)
            ptr.Free()
            Select Case rdata.Result
                Case RES_SUCCESS
                    res = SETHUSB_RESULT.RES_OK
                Case Else
                    res = SETHUSB_RESULT.RES_COMMUNICATION_ERROR
            End Select
        End If
        Return res
    End Function

    ''' <summary>
    ''' Checks whether a raw frame decodes under the same framing settings, without touching the
    ''' port; the decoded bytes are discarded.
    ''' </summary>
    Public Function TestFrame(ByVal frame() As Byte) As Boolean
        Dim decoded(frame.Length - 1) As Byte
        Dim indx As Integer = 0
        Return Me.mStxEtxProtocol.DecodeMessage(frame, frame.Length, decoded, indx)
    End Function


End Class
