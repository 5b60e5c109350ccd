Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Dallaza.Communication
Imports Xunit

Public Class CommunicationTests

    ''' <summary>
    ''' A loopback peer: answers each line it receives with answer(line), or stays silent when
    ''' answer gives Nothing.
    ''' </summary>
    Private Shared Function StartPeer(ByVal answer As Func(Of String, String)) As Integer
        ' Port 0 makes the system pick a free loopback port, which is read back from LocalEndpoint
        ' at the end.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim t As New Thread(Sub()
                                ' Only one client is served: the listener stops as soon as it
                                ' accepts, so later connections to this port are refused.
                                Using client As TcpClient = listener.AcceptTcpClient()
                                    listener.Stop()
                                    Dim stream As NetworkStream = client.GetStream()
                                    Dim line As New StringBuilder
                                    ' Bytes are collected one at a time, so answer gets each line
                                    ' with its CR LF still on. ReadByte gives -1 when the client
                                    ' closes, which ends the loop and the thread.
                                    Dim b As Integer = stream.ReadByte()
                                    Do While b >= 0
                                        line.Append(ChrW(b))
                                        If b = 10 Then
                                            Dim reply As String = answer(line.ToString())
                                            ' reply.Length works as the byte count because ASCII
                                            ' writes one byte per character. A Nothing reply sends
                                            ' nothing, imitating a silent device.
                                            If reply IsNot Nothing Then stream.Write(Encoding.ASCII.GetBytes(reply), 0, reply.Length)
                                            line.Clear()
                                        End If
                                        b = stream.ReadByte()
                                    Loop
                                End Using
                            End Sub)
        t.IsBackground = True
        t.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    ''' <summary>
    ''' With the default -1 the command goes out without a prefix, as the first test's exact match
    ''' needs; 7 makes it go out as "07".
    ''' </summary>
    Private Shared Function SocketPort(ByVal tcpPort As Integer, Optional ByVal address485 As Integer = -1) As SerialPort
        Dim rs As New Rs232 With {.CommunicationMedia = Rs232.ComMedia.Com_Socket, .Port = 0,
            .IPAddress = "127.0.0.1", .TCPPort = tcpPort, .Address485 = address485}
        Return New SerialPort(rs)
    End Function

    Private Class VersionCommand
        Inherits CommCommand
        Public Version As String
        Public Sub New(ByVal port As CommPort)
            ' A reply must match this pattern for the command to succeed. [\d\.]+ also takes a
            ' trailing dot, so "1.2." is a whole version.
            MyBase.New(port, "VERSION", "VER" & vbCrLf, 500, CommPriority.Low, "VER: (?<v>[\d\.]+)\r\n")
        End Sub
        Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
            Version = e.Match.Groups("v").Value
        End Sub
    End Class

    <Fact>
    Public Sub Command_OpensThePortAndMatchesTheReply()
        ' Any request other than exactly VER CR LF gets ERR04. Both reply lines come in one write,
        ' and only the first is matched. Response may or may not hold the second line, hence
        ' StartsWith.
        Dim port As SerialPort = SocketPort(StartPeer(Function(l) If(l = "VER" & vbCrLf, "VER: 1.2." & vbCrLf & "VER: 3.4" & vbCrLf, "ERR04" & vbCrLf)))
        Dim cmd As New VersionCommand(port)
        ' Done is asserted right after, so Start returns only when the exchange has ended; it has
        ' opened the port itself.
        cmd.Start()
        Assert.True(cmd.Done)
        Assert.True(port.IsOpen)
        Assert.Equal(0, cmd.LastException.Number)
        Assert.Equal("1.2.", cmd.Version)
        Assert.StartsWith("VER: 1.2.", cmd.Response)
        port.Close()
    End Sub

    <Fact>
    Public Sub Command_Over485_SendsAndTakesOffTheAddress()
        Dim sent As String = ""
        Dim port As SerialPort = SocketPort(StartPeer(Function(l)
                                                          sent = l
                                                          ' Echoing the first two received characters puts the
                                                          ' same address prefix on the reply.
                                                          Return l.Substring(0, 2) & "VER: 2.0" & vbCrLf
                                                      End Function), 7)
        Dim cmd As New VersionCommand(port)
        cmd.Start()
        Assert.Equal("07VER" & vbCrLf, sent)
        ' The command takes the "07" prefix off before matching, so neither Response nor Version
        ' carries it.
        Assert.Equal("VER: 2.0" & vbCrLf, cmd.Response)
        Assert.Equal("2.0", cmd.Version)
        port.Close()
    End Sub

    <Fact>
    Public Sub Command_ErrReplyGivesItsNumber()
        Dim port As SerialPort = SocketPort(StartPeer(Function(l) "ERR07" & vbCrLf))
        Dim cmd As New VersionCommand(port)
        cmd.Start()
        Assert.True(cmd.Done)
        ' ERR07 ends the command with number 7 and an empty Response, and OnValidate is never
        ' called, so Version stays Nothing.
        Assert.Equal(7, cmd.LastException.Number)
        Assert.Equal("", cmd.Response)
        Assert.Null(cmd.Version)
        port.Close()
    End Sub

    <Fact>
    Public Sub Command_SilenceGivesTheTimeout()
        Dim port As SerialPort = SocketPort(StartPeer(Function(l) Nothing))
        Dim cmd As New VersionCommand(port)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' The range allows scheduling slack but fails a command that waits far beyond the timeout
        ' given to Start.
        cmd.Start(300)
        Assert.InRange(watch.ElapsedMilliseconds, 300, 3000)
        Assert.True(cmd.Done)
        Assert.Equal(-1, cmd.LastException.Number)
        Assert.Equal(LastClientException.Timeout, CType(cmd.LastException.Number, LastClientException))
        Assert.Equal("", cmd.Response)
        port.Close()
    End Sub

    <Fact>
    Public Sub Command_WithoutPeerFailsWithTheTimeoutNumber()
        ' A port freed at once has no listener, so the connection is refused. The command still
        ' ends Done, with the same -1 as silence.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim tcpPort As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim cmd As New VersionCommand(SocketPort(tcpPort))
        cmd.Start()
        Assert.True(cmd.Done)
        Assert.Equal(-1, cmd.LastException.Number)
    End Sub

    <Fact>
    Public Sub CRC16_KnownVectors()
        Dim data As Byte() = Encoding.ASCII.GetBytes("123456789")
        ' These are fixed results for two initial values over the same nine bytes. The last line
        ' checks that Calc with an initial value equals Calculate with &H8408 over the first four
        ' bytes.
        Assert.Equal(&H2189US, CRC16.Calculate(data, data.Length, &H8408US, 0US))
        Assert.Equal(&H6F91US, CRC16.Calculate(data, data.Length, &H8408US, &HFFFFUS))
        Assert.Equal(CRC16.Calculate(data, 4, &H8408US, &HDECAUS), CRC16.Calc(data, 4, &HDECAUS))
    End Sub

    <Fact>
    Public Sub StxEtx_EncodesMasksAndDecodesWithTheCrc()
        Dim protocol As New StxEtxProtocol(&H8408US, &HDECAUS, Nothing)
        Dim payload As Byte() = {&H41, 2, &H10, 3, &H42}
        Dim frame As Byte() = protocol.EncodeMessage(payload)
        Assert.Equal(2, frame(0))
        Assert.Equal(3, frame(frame.Length - 1))
        ' Payload bytes 2, &H10 and 3 are each sent as &H10 followed by the byte Or &H80, for
        ' example 2 as &H10 &H82. None of them appears bare between the end markers, and the five
        ' payload bytes take eight frame bytes.
        Assert.Equal({&H41, &H10, &H82, &H10, &H90, &H10, &H83, &H42}, frame.Skip(1).Take(8).ToArray())
        Dim decoded(payload.Length - 1) As Byte
        Dim n As Integer
        Assert.True(protocol.DecodeMessage(frame, frame.Length, decoded, n))
        Assert.Equal(payload, decoded)
        ' Changing &H41 to &H40 keeps the frame well formed, but the CRC no longer agrees, so
        ' decoding fails.
        frame(1) = &H40
        Assert.False(protocol.DecodeMessage(frame, frame.Length, decoded, n))
    End Sub

    <Fact>
    Public Sub PortXml_RoundTripKeepsTheSettings()
        Dim rs As New Rs232 With {.CommunicationMedia = Rs232.ComMedia.Com_Socket, .Port = 0, .BaudRate = 115200,
            .Parity = Rs232.DataParity.Parity_Even, .DataBit = 7, .StopBit = Rs232.DataStopBit.StopBit_2,
            .IPAddress = "127.0.0.1", .TCPPort = 4001, .Udp = True, .Address485 = 12, .MaxPacketSize = 64,
            .PacketsInterval = 20, .LockBaudRate = True}
        Dim xml As String = New SerialPort(rs).SerializeToXml()
        Dim back As SerialPort = New SerialPort(xml, False)
        ' Serializing the read-back port must give the very same XML, so every setting above
        ' survives the trip.
        Assert.Equal(xml, back.SerializeToXml())
        Assert.Equal(Rs232.ComMedia.Com_Socket, back.CommunicationMedia)
        ' ToString gives the medium, address, port and 485 address. Properties adds the UDP, lock,
        ' packet and interval settings.
        Assert.Equal("TCP 127.0.0.1:4001 ADD 12", New SerialPort(New Rs232 With {.CommunicationMedia = Rs232.ComMedia.Com_Socket, .IPAddress = "127.0.0.1", .TCPPort = 4001, .Address485 = 12}).ToString())
        Assert.Equal("UDP 127.0.0.1:4001 ADD 12 LOCKEDBAUD PACKET=64 INTERVAL=20", back.Properties())
        Assert.Equal(115200, back.Port232.BaudRate)
        Assert.Equal(7, back.Port232.DataBit)
        Assert.Equal(Rs232.DataStopBit.StopBit_2, back.Port232.StopBit)
        Assert.Equal(Rs232.DataParity.Parity_Even, back.Port232.Parity)
        ' Text that is not Rs232's XML gives the defaults: COM1 9600 N81.
        Assert.Equal("COM1 9600 N81", New SerialPort("<nothing/>", False).ToString())
    End Sub

End Class
