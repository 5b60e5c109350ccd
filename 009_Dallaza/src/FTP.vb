''' <summary>
''' Implements an FTP client over two TCP connections: a control connection that carries commands
''' and text replies, and a passive-mode data connection opened for each listing or transfer.
''' Constructing with a server address connects and reads the 220 greeting, and IdVerify must then
''' log in before listings, transfers or file and folder commands. Every command writes ASCII bytes
''' to the control stream, and GetResponse reads whatever reply bytes are queued, raising
''' ServerReplied and appending to a buffer that FTPResponse hands out and clears. Listing and
''' transfer methods call cmdPasv2Port first, which parses the 227 reply and opens the data socket
''' that the read and write helpers then drain and close. Most failures are reported through
''' ErrorOccured with an EC code rather than thrown.
''' </summary>
Public Class FTP
    ''' <summary>
    ''' Control connection to the server; commands go out and replies come back on mNetStream, which
    ''' is taken from it after Connect.
    ''' </summary>
    Private mTCPClient As New System.Net.Sockets.TcpClient
    Private mNetStream As System.Net.Sockets.NetworkStream
    ''' <summary>
    ''' Scratch buffer shared by every send and receive in the class, so each method refills it
    ''' before use and two operations cannot use it at the same moment.
    ''' </summary>
    Private mBytes() As Byte
    Private intBytesRec As Long
    Private mDataStream As System.Net.Sockets.NetworkStream
    ''' <summary>
    ''' Data connection; cmdPasv2Port replaces it with a new client for each passive transfer, and
    ''' the transfer helpers close it when they finish.
    ''' </summary>
    Private mTCPData As New System.Net.Sockets.TcpClient
    Private mServerAddr As System.Net.IPAddress
    Private mFTPPort As Integer = 21
    Private mConnected As Boolean = False
    ''' <summary>
    ''' Accumulates every reply read by GetResponse until the FTPResponse property is read;
    ''' cmdPasv2Port and FtpPutFile parse the newest reply from its end.
    ''' </summary>
    Private mFTPResponse As String
    Public Delegate Sub DnsCallback(ByVal ar As System.IAsyncResult)

#Region " Enumerations"
    ''' <summary>
    ''' Codes passed as the first argument of ErrorOccured. The codes under 30 that are raised here
    ''' carry the caught exception's text as the message; codes of 30 and above carry a fixed
    ''' message for bad input or an unexpected server reply.
    ''' </summary>
    Enum EC
        NoError = 0
        BuildConnectionFailed = 1
        ConnectionClosingFailed = 2
        DirListFailed = 3
        ProttectedChannelFailed = 4
        DownloadFailed = 5
        UploadFailed = 6
        FTPCommandFailed = 7
        FTPGetFileFailed = 8
        FTPPutFileFailed = 9
        InvalidEntry = 30
        ServerImproper = 31
        ServerRejectedUser = 32
        ServerRejectedPass = 33
        ServerDeniedDirList = 34
        InvalidFileLength = 35
        DownUpLoadFailure = 36
        UnknownError = 9999
    End Enum
#End Region
#Region " Objects"
#Region " Events"
    Event ServerReplied(ByVal ServerReply As String)
    Event ServerCalled(ByVal CallMsg As String)
    Event ErrorOccured(ByVal ErrorCode As Integer, ByVal ErrMessage As String)
    Event Transferring(ByVal intTransferred As Integer, ByVal intTotalFile As Integer)
#End Region
#Region " Properties"
    ReadOnly Property ServerAddress() As System.Net.IPAddress
        Get
            ServerAddress = mServerAddr
        End Get
    End Property
    ReadOnly Property FTPPort() As Integer
        Get
            FTPPort = mFTPPort
        End Get
    End Property
    ReadOnly Property Connected() As Boolean
        Get
            Connected = mConnected
        End Get
    End Property
    ''' <summary>
    ''' Reading is destructive: the getter returns everything gathered since the last read and then
    ''' empties the buffer, so a second read straight afterwards returns an empty string.
    ''' </summary>
    ReadOnly Property FTPResponse() As String
        Get
            FTPResponse = mFTPResponse
            mFTPResponse = ""
        End Get
    End Property
#End Region
#End Region
#Region " Construction & Destruction"

    'Constructor without connection
    Sub New()
    End Sub

    'Overload for constructor, IPAddress as param
    Sub New(ByVal ServerAddr As System.Net.IPAddress, ByVal FtpPort As Integer)
        BuildConnection(ServerAddr, FtpPort)
    End Sub

    'Overload for constructor,string servname as param
    Sub New(ByVal ServerAddr As String, ByVal FtpPort As Integer)
        Try
            ' Resolves the host name through DNS and connects to the first address returned; if
            ' the lookup throws, a message box is shown instead of the exception reaching the
            ' caller.
            BuildConnection(System.Net.Dns.GetHostEntry(ServerAddr).AddressList(0), FtpPort)
        Catch X As Exception
            MsgBox(X.ToString)
            Me.Dispose()
        End Try
    End Sub

    'Destructor
    Protected Sub Dispose()
        If mConnected = False Then Me.Close()
    End Sub
#End Region
#Region " FTP metods"

    ''' <summary>
    ''' Connects the control socket and consumes the greeting. A reply starting "220 " is a complete
    ''' greeting, while "220-" starts a multi-line greeting, so one more read collects its remaining
    ''' lines. Any other reply raises ServerImproper.
    ''' </summary>
    Private Sub BuildConnection(ByVal ServerAddr As System.Net.IPAddress, ByVal FtpPort As Integer)
        'Validate parameter
        Dim strResponse As String
        ' Rejects 0, negative values and values above 65535 before the socket is touched, which
        ' leaves mConnected False, so every other method returns early.
        If FtpPort <= 0 OrElse FtpPort > 65535 Then
            RaiseEvent ErrorOccured(EC.InvalidEntry, "Port number must be between 1 and 65535!")
            Exit Sub
        End If
        'Try connection
        mServerAddr = ServerAddr
        mFTPPort = FtpPort
        Try
            mTCPClient.Connect(ServerAddr, FtpPort)
            mNetStream = mTCPClient.GetStream

            'Get server response 
            strResponse = Me.GetResponse
            If strResponse.Substring(0, 4) <> "220 " Then
                If strResponse.Substring(0, 3) <> "220" Then
                    RaiseEvent ErrorOccured(EC.ServerImproper, "Serever replied improperly during connection!")
                Else
                    Me.GetResponse() 'PADDING message lines
                End If
            End If

            'Assign value
            mConnected = True

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.BuildConnectionFailed, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sends QUIT, reads the goodbye reply and closes the control socket. The Finally clears
    ''' mConnected even when the write or read throws, so later calls treat the object as
    ''' disconnected instead of writing to a broken stream.
    ''' </summary>
    Public Sub Close()
        'Closing connection if necessary
        If mConnected = False Then Exit Sub

        'Destroy connection
        mBytes = Nothing

        Try
            mBytes = System.Text.Encoding.ASCII.GetBytes("QUIT" & vbCrLf)
            mNetStream.Write(mBytes, 0, mBytes.Length)
            Me.GetResponse()
            mTCPClient.Close()
        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.ConnectionClosingFailed, ex.ToString)
        Finally
            mConnected = False 'Assign value
        End Try
    End Sub
    ''' <summary>
    ''' Reads at least once, blocking until the server sends something, and then keeps reading only
    ''' while more bytes are already queued. It returns the text that has arrived by then, which may
    ''' hold several reply lines or only part of one. The buffer gets one extra slot because ReDim
    ''' takes an upper bound, not a length.
    ''' </summary>
    Private Function GetResponse() As String
        Dim strTmp As String
        strTmp = "" 'Initialize
        'Read server response
        Do
            'Read out all stream data 
            ReDim mBytes(mTCPClient.ReceiveBufferSize)
            intBytesRec = mNetStream.Read(mBytes, 0, mTCPClient.ReceiveBufferSize)
            strTmp += System.Text.Encoding.ASCII.GetString(mBytes, 0, intBytesRec)
        Loop While mNetStream.DataAvailable

        ' Empty text raises no event, but it is still appended and returned.
        If strTmp.Length > 0 Then RaiseEvent ServerReplied(strTmp)
        mFTPResponse &= strTmp
        GetResponse = strTmp
    End Function

    ''' <summary>
    ''' Logs in with USER and then PASS. USER must be answered with "331 " and PASS with "230 "; any
    ''' other reply raises the matching rejection event and stops the login. An empty ID is replaced
    ''' by anonymous, and the ServerCalled event shows the password masked.
    ''' </summary>
    Sub IdVerify(ByVal strID As String, ByVal strPW As String)
        Dim strTmp As String
        'Exit if no connection existed
        If mConnected = False Then Exit Sub

        'If User ID = "" then set to Anonymous
        If strID.Length = 0 Then strID = "anonymous"

        'Send strID 
        strTmp = "USER " & strID & vbCrLf
        RaiseEvent ServerCalled(strTmp)
        mBytes = System.Text.Encoding.ASCII.GetBytes(strTmp)
        mNetStream.Write(mBytes, 0, mBytes.Length)
        'Get server response
        strTmp = Me.GetResponse
        If strTmp.Substring(0, 4) <> "331 " Then
            RaiseEvent ErrorOccured(EC.ServerRejectedUser, "Server rejected user " & strID & "!")
            Exit Sub
        Else
            'Send password
            strTmp = "PASS " & strPW & vbCrLf
            RaiseEvent ServerCalled("PASS ********" & vbCrLf)
            mBytes = System.Text.Encoding.ASCII.GetBytes(strTmp)
            mNetStream.Write(mBytes, 0, mBytes.Length)

            'Get server response
            strTmp = Me.GetResponse
            If strTmp.Substring(0, 4) <> "230 " Then
                RaiseEvent ErrorOccured(EC.ServerRejectedPass, "Incorrect password! Server rejected password...")
                Exit Sub
            End If

            ' Lets any remaining welcome lines arrive and then drains them, so they are not taken
            ' as the reply to the next command.
            Application.DoEvents()
            If mNetStream.DataAvailable Then Me.GetResponse()

        End If
    End Sub

#Region " Directory listing "
    ''' <summary>
    ''' Lists a directory over a passive data connection. The default ".." sends LIST with the -aL
    ''' options and no path, and any other value is sent as the path. PASV must come first, so the
    ''' data socket exists before LIST makes the server send. Returns the raw listing text as the
    ''' server formats it, or "" on failure.
    ''' </summary>
    Function DirList(Optional ByVal cDirectory As String = "..") As String
        Dim strTmp As String, intDataPort As Integer, memDir As New System.IO.MemoryStream
        Dim strFN As String = ""

        'Check connection
        If mConnected = False Then Return ""

        Try
            intDataPort = Me.cmdPasv2Port()

            If cDirectory = ".." Then
                strTmp = "LIST -aL" & vbCrLf
            Else
                strTmp = "LIST " & cDirectory & vbCrLf
            End If

            RaiseEvent ServerCalled(strTmp)
            mBytes = System.Text.Encoding.ASCII.GetBytes(strTmp)
            mNetStream.Write(mBytes, 0, mBytes.Length)

            ' Reads the preliminary reply (normally 150) before the data socket is drained; the
            ' listing itself arrives only on the data connection.
            strTmp = Me.GetResponse()

            memDir = Me.GetInfo(intDataPort) 'DataTransfer
            strFN = System.Text.Encoding.ASCII.GetString(memDir.ToArray, 0, memDir.Length)

            'ASK SERVER WHETHER INITIATING FILE TRANSFER! (A fast server's 226 may have come with its 1xx.)
            If Not strTmp.Contains(vbLf & "226 ") Then strTmp = Me.GetResponse()
            If strTmp.Substring(0, 4) <> "150 " Then
                RaiseEvent ErrorOccured(EC.ServerDeniedDirList, "Server denied DirListCommand!")
            End If

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.DirListFailed, ex.ToString)
        End Try
        Return strFN
    End Function
#End Region

#Region " Protected channel "
    ''' <summary>
    ''' Sends PASV, turns the 227 reply into a port number and opens mTCPData to the control
    ''' server's address on that port; the host numbers in the reply are not used. Example: for "227
    ''' Entering Passive Mode (192,168,1,2,19,137)" the text between the last comma and ")" gives
    ''' 137 and the field before it gives 19, so the port is 19 * 256 + 137 = 5001. Returns 0
    ''' without sending anything when not connected.
    ''' </summary>
    Function cmdPasv2Port() As Integer
        Dim strTmp As String
        Dim intPos1 As Integer, intPos2 As Integer, intDPort As Integer
        If mConnected = False Then Exit Function
        mBytes = Nothing

        'Change transfer mode to PASV
        strTmp = "PASV" & vbCrLf
        RaiseEvent ServerCalled(strTmp)
        mBytes = System.Text.Encoding.ASCII.GetBytes(strTmp)

        Try
            mNetStream.Write(mBytes, 0, mBytes.Length)

            strTmp = Me.GetResponse() 'PASV MODE 227
            ' If the first read was not the 227 reply, one more read is taken, and the parse then
            ' uses mFTPResponse, whose end holds the most recent reply text.
            If strTmp.Substring(0, 4) <> "227 " Then
                Me.GetResponse() 'PADDING 669 
            End If
            strTmp = mFTPResponse

            'Find the last comma exepcted to be in front of the listening port's low byte
            intPos1 = strTmp.LastIndexOf(",")
            intPos2 = strTmp.LastIndexOf(")")

            'Calculate the low byte
            intDPort = CInt(strTmp.Substring(intPos1 + 1, intPos2 - intPos1 - 1))

            'Change drom parentheses to comma
            strTmp = strTmp.Substring(1, intPos1 - 1)
            intPos2 = intPos1
            intPos1 = strTmp.LastIndexOf(",")

            'Calculate the high byte 
            intDPort = 256 * CInt(strTmp.Substring(intPos1 + 1, intPos2 - intPos1 - 2)) + intDPort
            'Try this port
            mTCPData = New System.Net.Sockets.TcpClient(mServerAddr.ToString(), intDPort)
            mTCPData.ReceiveBufferSize = 16384
            'Data stream
            mDataStream = mTCPData.GetStream

        Catch ex As Exception
            ' The message box shows the reason, and the rethrow lets the caller's Catch report its
            ' own error code instead of going on without a data stream.
            MsgBox(ex.Message, , "BibI")
            ' The caller's transfer stops here too, rather than going on without a data stream.
            Throw
        End Try
        cmdPasv2Port = intDPort
    End Function
    ''' <summary>
    ''' Reads a transfer from the data socket into memory. A BytesWillRec of 0 reads until the
    ''' server closes the connection and Read returns 0. A positive value reads until that many
    ''' bytes have arrived or the stream closes, whichever happens first. A Transferring event
    ''' follows every read and carries the running total.
    ''' </summary>
    Private Function OtherPortGet(ByVal intDataPort As Integer, Optional ByVal BytesWillRec As Long = 0) As System.IO.MemoryStream
        Dim memFile As New System.IO.MemoryStream(), lngtransferred As Long
        If BytesWillRec < 0 Then
            RaiseEvent ErrorOccured(EC.InvalidFileLength, "Invalid file length!")
            Return memFile
        End If

        Try
            ReDim mBytes(mTCPData.ReceiveBufferSize)
            ' The first read always runs, so an empty transfer ends after one Read that returns 0.
            intBytesRec = mDataStream.Read(mBytes, 0, mTCPData.ReceiveBufferSize)
            memFile.Write(mBytes, 0, intBytesRec)
            lngtransferred = intBytesRec
            RaiseEvent Transferring(lngtransferred, BytesWillRec)

            'BytesWillRec = 0 means data transfering till the end of stream
            Do While BytesWillRec = 0 AndAlso intBytesRec > 0
                'Read out all stream data
                ReDim mBytes(mTCPData.ReceiveBufferSize)
                intBytesRec = mDataStream.Read(mBytes, 0, mTCPData.ReceiveBufferSize)
                memFile.Write(mBytes, 0, intBytesRec)
                lngtransferred += intBytesRec
                RaiseEvent Transferring(lngtransferred, BytesWillRec)
                Beep()
                Application.DoEvents()
            Loop
            'A closed stream (Read gives 0) ends the transfer short of the declared size
            Do While lngtransferred < BytesWillRec AndAlso intBytesRec > 0
                'Read out all stream data
                ReDim mBytes(mTCPData.ReceiveBufferSize)
                intBytesRec = mDataStream.Read(mBytes, 0, mTCPData.ReceiveBufferSize)
                memFile.Write(mBytes, 0, intBytesRec)
                lngtransferred += intBytesRec
                RaiseEvent Transferring(lngtransferred, BytesWillRec)
            Loop
            mTCPData.Close()
        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.DownloadFailed, ex.ToString)
        End Try
        Return memFile
    End Function

    ''' <summary>
    ''' Uploads a local file in pages of 16384 bytes. Example: a 40000-byte file gives mBytes 40001
    ''' slots, because ReDim takes an upper bound, so the pages are 16384, 16384 and 7233 bytes.
    ''' </summary>
    Private Function OtherPortPut1(ByVal intDataPort As Integer, ByVal strFN As String, Optional ByVal BytesWillRec As Long = 0) As System.IO.MemoryStream
        Dim memFile As New System.IO.MemoryStream, lngtransferred As Long
        Dim intPage As Integer = 16384
        If BytesWillRec < 0 Then
            RaiseEvent ErrorOccured(EC.InvalidFileLength, "Invalid declared file length!")
            Return memFile
        End If
        Try
            ReDim mBytes(CInt(FileLen(strFN)))
            Dim fsMyFile As System.IO.FileStream = IO.File.OpenRead(strFN)
            intBytesRec = fsMyFile.Read(mBytes, 0, FileLen(strFN))

            Do While lngtransferred < mBytes.Length
                If (mBytes.Length - lngtransferred) < 16384 Then intPage = mBytes.Length - lngtransferred
                memFile.Write(mBytes, lngtransferred, intPage)
                memFile.WriteTo(mDataStream)
                lngtransferred += intPage
                Application.DoEvents()
            Loop
            'Close stream
            mDataStream.Close()
            mTCPData.Close()
        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.UploadFailed, ex.ToString)
        End Try
        Return memFile
    End Function

    ''' <summary>
    ''' Sends a whole local file in one write to the data socket. ReDim with the file length makes
    ''' one slot more than the file holds, so writing Length - 1 bytes sends exactly the file. For
    ''' example, a 1000-byte file fills slots 0 to 999 and slot 1000 is not sent. Closing the data
    ''' socket afterwards marks the end of the file for the server.
    ''' </summary>
    Private Function OtherPortPut(ByVal intDataPort As Integer, ByVal strFN As String, Optional ByVal BytesWillRec As Long = 0) As System.IO.MemoryStream
        Dim memFile As New System.IO.MemoryStream
        If BytesWillRec < 0 Then
            RaiseEvent ErrorOccured(EC.InvalidFileLength, "Invalid declared file length!")
            Return memFile
        End If
        Try
            ReDim mBytes(CInt(FileLen(strFN)))
            Dim fsMyFile As System.IO.FileStream = IO.File.OpenRead(strFN)
            intBytesRec = fsMyFile.Read(mBytes, 0, FileLen(strFN))
            fsMyFile.Close()
            memFile.Write(mBytes, 0, mBytes.Length - 1)
            memFile.WriteTo(mDataStream)
            'Close stream
            mDataStream.Close()
            mTCPData.Close()
        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.UploadFailed, ex.ToString)
        End Try
        Return memFile
    End Function

    ''' <summary>
    ''' Sends one raw command line and returns whatever reply text GetResponse collects, which may
    ''' be several lines. Returns "" when not connected, or when the write or read throws, in which
    ''' case the exception goes to ErrorOccured.
    ''' </summary>
    Function FtpCommand(ByVal strCommand As String) As String
        Dim strReply As String = ""
        If mConnected = False Then Return ""
        Try
            mBytes = Nothing
            RaiseEvent ServerCalled(strCommand & vbCrLf)
            mBytes = System.Text.Encoding.ASCII.GetBytes(strCommand & vbCrLf)
            mNetStream.Write(mBytes, 0, mBytes.Length)
            strReply = Me.GetResponse()
        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.FTPCommandFailed, ex.ToString)
        End Try
        Return strReply
    End Function

    ''' <summary>
    ''' Downloads strFile to the local path strDest in binary mode, in this order: TYPE I, PASV to
    ''' open the data socket, RETR, then the read. An intSize of 0 reads until the server closes the
    ''' connection; otherwise reading stops at intSize bytes. The whole file is returned in the
    ''' MemoryStream and is also written to disk, replacing any existing file at strDest.
    ''' </summary>
    Function FtpGetFile(ByVal strFile As String, ByVal strDest As String, ByVal intSize As Integer) As System.IO.MemoryStream
        Dim memFile As New System.IO.MemoryStream, intDPort As Integer
        If mConnected = False Then Return memFile
        Try
            Me.FtpCommand("TYPE I")
            intDPort = Me.cmdPasv2Port()
            Dim strReply As String = Me.FtpCommand("RETR " & strFile)
            memFile = Me.OtherPortGet(intDPort, intSize)
            'Write datastream to disk
            Dim bteIn() As Byte 'Byte used to receive the data stream
            'Copy stream data to the buffer 
            bteIn = memFile.ToArray()
            'Write a new file with that buffer 
            Dim fsOut As System.IO.FileStream = System.IO.File.Create(strDest)
            fsOut.Write(bteIn, 0, bteIn.Length)
            fsOut.Close()
            ' A fast server's 226 can arrive in the same read as the reply to RETR. AndAlso means
            ' another reply is read only when the 226 is absent, and a reply other than 226 raises
            ' DownUpLoadFailure.
            If Not strReply.Contains(vbLf & "226 ") AndAlso Me.GetResponse().Substring(0, 4) <> "226 " Then
                RaiseEvent ErrorOccured(EC.DownUpLoadFailure, "Transfer failure!")
            End If
        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.FTPGetFileFailed, ex.ToString)
        End Try
        Return memFile
    End Function

    ''' <summary>
    ''' Uploads the local file strFile to the remote name strDest in binary mode, in this order:
    ''' TYPE I, PASV, STOR, then OtherPortPut sends the bytes and closes the data socket. After that
    ''' the server's 226 is read as confirmation. intSize is checked only for being negative.
    ''' </summary>
    Function FtpPutFile(ByVal strFile As String, ByVal strDest As String, ByVal intSize As Integer) As System.IO.MemoryStream
        'Transfer File from client to server
        Dim memFile As New System.IO.MemoryStream, intDPort As Integer
        If mConnected = False Then Return memFile
        Try
            Me.FtpCommand("TYPE I")
            Dim intType As Short, intFirstCommaPos As Short
            intDPort = Me.cmdPasv2Port()
            Me.FtpCommand("STOR " & strDest)
            intType = mFTPResponse.LastIndexOf(")", mFTPResponse.Length - 1)
            intFirstCommaPos = mFTPResponse.LastIndexOf("(", intType)
            intType = mFTPResponse.IndexOf(" ", intFirstCommaPos) 'position of endline
            Dim strRemotePort As String = mFTPResponse.Substring(intFirstCommaPos + 1, intType - intFirstCommaPos - 1)
            memFile = Me.OtherPortPut(intDPort, strFile, intSize)
            If Me.GetResponse.Substring(0, 4) <> "226 " Then
                RaiseEvent ErrorOccured(EC.DownUpLoadFailure, "Transfer failure!")
            End If

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.FTPPutFileFailed, ex.ToString)
        End Try
        Return memFile
    End Function

    ''' <summary>
    ''' Runs LIST for a single name and returns the raw line or lines the server sends. Unlike
    ''' DirList, it drains the data socket before it reads any control reply, so the next read picks
    ''' up the 150 reply and possibly the 226 with it. Returns "" when not connected or after an
    ''' exception.
    ''' </summary>
    Function FileDet(ByVal strFN As String) As String
        Dim strTmp As String, intDataPort As Integer, memDir As New System.IO.MemoryStream

        'Check connection
        If mConnected = False Then Return ""

        Try
            intDataPort = Me.cmdPasv2Port()

            strTmp = "LIST " & strFN & vbCrLf
            RaiseEvent ServerCalled(strTmp)
            mBytes = System.Text.Encoding.ASCII.GetBytes(strTmp)
            mNetStream.Write(mBytes, 0, mBytes.Length)
            memDir = Me.GetInfo(intDataPort) 'DataTransfer

            Dim strDir As String = System.Text.Encoding.ASCII.GetString(memDir.ToArray, 0, memDir.Length)
            'ASK SERVER WHETHER INITIATING FILE TRANSFER!
            strTmp = Me.GetResponse()

            If strTmp.Substring(0, 4) <> "150 " Then
                RaiseEvent ErrorOccured(EC.ServerDeniedDirList, "Server denied DirListCommand!")
            End If
            Return strDir

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.DirListFailed, ex.ToString)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same reading scheme as OtherPortGet but raises no Transferring events. Both callers
    ''' here pass no size, so a listing is read until the server closes the data connection.
    ''' </summary>
    Private Function GetInfo(ByVal intDataPort As Integer, Optional ByVal BytesWillRec As Long = 0) As System.IO.MemoryStream
        Dim memFile As New System.IO.MemoryStream, lngtransferred As Long
        If BytesWillRec < 0 Then
            RaiseEvent ErrorOccured(EC.InvalidFileLength, "Invalid file length!")
            Return memFile
        End If
        Try
            ReDim mBytes(mTCPData.ReceiveBufferSize)
            intBytesRec = mDataStream.Read(mBytes, 0, mTCPData.ReceiveBufferSize)
            memFile.Write(mBytes, 0, intBytesRec)
            lngtransferred = intBytesRec

            'BytesWillRec = 0 means data transfering till the end of stream
            Do While BytesWillRec = 0 AndAlso intBytesRec > 0
                'Read out all stream data
                ReDim mBytes(mTCPData.ReceiveBufferSize)
                intBytesRec = mDataStream.Read(mBytes, 0, mTCPData.ReceiveBufferSize)
                memFile.Write(mBytes, 0, intBytesRec)
                lngtransferred += intBytesRec
                Beep()
                Application.DoEvents()
            Loop
            Do While lngtransferred < BytesWillRec
                'Read out all stream data
                ReDim mBytes(mTCPData.ReceiveBufferSize)
                intBytesRec = mDataStream.Read(mBytes, 0, mTCPData.ReceiveBufferSize)
                memFile.Write(mBytes, 0, intBytesRec)
                lngtransferred += intBytesRec
            Loop
            mTCPData.Close()
        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.DownloadFailed, ex.ToString)
        End Try
        Return memFile
    End Function
#End Region

    ''' <summary>
    ''' With bCreate True it sends MKD and counts a "257 " reply as success; otherwise it sends RMD
    ''' and counts "250 " as success. Example: FolderOp("logs", False) sends "RMD logs" and returns
    ''' True only on a reply starting "250 ".
    ''' </summary>
    Function FolderOp(ByVal cName As String, Optional ByVal bCreate As Boolean = True) As Boolean
        Dim cResult As String
        If bCreate = True Then
            cResult = Me.FtpCommand("MKD " & cName)
            FolderOp = (cResult.Substring(0, 4) = "257 ")
        Else
            cResult = Me.FtpCommand("RMD " & cName)
            FolderOp = (cResult.Substring(0, 4) = "250 ")
        End If

    End Function

    Function RenameFile(ByVal cOldName As String, ByVal cNewName As String) As Boolean
        'RNFR command, then RNTO command
        RenameFile = (Me.FtpCommand("RNFR " & cOldName).Substring(0, 4) = "350 ") And (Me.FtpCommand("RNTO " & cNewName).Substring(0, 4) = "250 ")
    End Function

    Function DeleteFile(ByVal cFileName As String) As Boolean
        Dim cTmp As String
        'DELE command
        cTmp = Me.FtpCommand("DELE " & cFileName)

        ' Only a reply whose first four characters are "250 " counts as success; any other reply
        ' gives False.
        DeleteFile = (cTmp.Substring(0, 4) = "250 ")
    End Function
#End Region

End Class
