' Adapts an Rs232 object to the CommPort interface: all settings, reads, writes, purging and
' logging are passed to the Rs232 held in rs. Constructors build that object from an XML file,
' from XML text or from explicit line parameters, and Config and ReloadProperties can replace it
' later. Open must succeed before Read and the Write overloads do anything, because each of them
' returns early when IsOpen is false. Write(CommCommand) splits long commands into packets,
' pausing between them, and restores the RS-485 address flag on rs once each write is done.
Option Strict On
Option Explicit On

Public Class SerialPort
    Inherits CommPort
    ''' <summary>
    ''' The single link to the hardware, shared by every member; constructors, Config and
    ''' ReloadProperties replace it outright, so an object obtained earlier through Port232 no
    ''' longer follows this port after a reload.
    ''' </summary>
    Private rs As Rs232
    ''' <summary>
    ''' Passed to rs.Open as its attempt count, so a change affects only later Open calls.
    ''' </summary>
    Private mOpenRetries As Int32 = 3   'numero di retry

    ''' <summary>
    ''' Buffer size and timeout come from the file, unlike the parameter constructors, which force
    ''' BufferSize to 2048.
    ''' </summary>
    Public Sub New(Optional ByVal config_file As String = "Port.xml")
        rs = Rs232.DeSerializePort(config_file)
    End Sub

    ''' <summary>
    ''' Stores the caller's own Rs232 instance, so changes made through either reference affect
    ''' both, and it overwrites that instance's BufferSize with 2048.
    ''' </summary>
    Public Sub New(ByRef NewRs232 As Rs232)
        rs = NewRs232
        rs.BufferSize = 2048
    End Sub

    ''' <summary>
    ''' Settings not assigned here keep whatever the Rs232 constructor gives them; BufferSize and
    ''' Timeout are fixed at 2048 and 50.
    ''' </summary>
    Public Sub New(ByVal Port As Int32, ByVal Baudrate As Int32, ByVal DataBit As Int32, ByVal Parity As Rs232.DataParity, ByVal StopBit As Rs232.DataStopBit)
        rs = New Rs232()
        rs.Port = Port
        rs.BaudRate = Baudrate
        rs.DataBit = DataBit
        rs.Parity = Parity
        rs.StopBit = StopBit
        rs.BufferSize = 2048
        rs.Timeout = 50

    End Sub

    Public Sub New(ByVal Port As Int32, ByVal Baudrate As Int32, ByVal DataBit As Int32, ByVal Parity As Rs232.DataParity, ByVal StopBit As Rs232.DataStopBit, ByVal IpAddress As String, ByVal TcpPort As Int32)
        rs = New Rs232()
        rs.Port = Port
        rs.BaudRate = Baudrate
        rs.DataBit = DataBit
        rs.Parity = Parity
        rs.StopBit = StopBit
        rs.BufferSize = 2048
        rs.Timeout = 50
        rs.IPAddress = IpAddress
        rs.TCPPort = TcpPort

    End Sub
    ''' <summary>
    ''' isfile selects whether cfg is a file path or the XML text itself.
    ''' </summary>
    Public Sub New(ByVal cfg As String, ByVal isfile As Boolean)
        If isfile = True Then
            rs = Rs232.DeSerializePort(cfg)
        Else
            rs = Rs232.DeSerializePortFromStream(cfg)
        End If
    End Sub
    Public Function Clone() As SerialPort
        ' New SerialPort() runs the optional-parameter constructor, which first loads Port.xml;
        ' that Rs232 is then replaced by a clone of this port's, while OpenRetries is not copied
        ' and goes back to 3.
        Dim NewPort As SerialPort = New SerialPort() With {.rs = rs.Clone}
        Return NewPort
    End Function

    Public Property OpenRetries() As Int32
        Get
            Return mOpenRetries
        End Get
        Set(ByVal value As Int32)
            mOpenRetries = value
        End Set
    End Property

    Public Overrides Sub SetBaudRate(ByVal BaudRate As Integer)
        rs.SetBaudRate(BaudRate)
    End Sub

    Public ReadOnly Property Port() As Int32
        Get
            Return rs.Port
        End Get
    End Property

    Public ReadOnly Property Port232() As Rs232
        Get
            Return rs
        End Get
    End Property

    ''' <summary>
    ''' Save serial port parameters in config file
    ''' </summary>
    ''' <param name="config_file">Config file full path</param>
    Public Sub Serialize(Optional ByVal config_file As String = "")
        ' An empty path falls back to Port.xml, the same default the first constructor reads.
        If config_file = "" Then
            rs.SerializePort("Port.xml")
        Else
            rs.SerializePort(config_file)
        End If
    End Sub

    Public Function SerializeToXml() As String
        Return rs.SerializePortToXml()
    End Function
    ''' <summary>
    ''' Sets how many bytes Read asks rs for in each call.
    ''' </summary>
    Public Property BufferSize() As Int32
        Get
            Return rs.BufferSize
        End Get
        Set(ByVal value As Int32)
            rs.BufferSize = value
        End Set
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return rs.Description
        End Get
    End Property

    ''' <summary>
    ''' The base Open runs first; if rs.Open throws after its OpenRetries attempts, State is forced
    ''' back to Closed, so callers learn the outcome from State or IsOpen rather than from the
    ''' returned value.
    ''' </summary>
    Public Overrides Function Open() As Boolean
        MyBase.Open()
        Try
            rs.Open(OpenRetries)
        Catch ex As Exception  'apre la porta con n tentativi
            State = CommPortState.Closed
        End Try
        Return False 'Always

    End Function
    ''' <summary>
    ''' rs.Close is not wrapped in Try, so any exception it raises reaches the caller after the base
    ''' state has already been closed.
    ''' </summary>
    Public Overrides Function Close() As Boolean
        MyBase.Close()
        rs.Close()
        Return False
    End Function

    ''' <summary>
    ''' Yields "" when the port is closed, when nothing arrived or when reading throws; otherwise it
    ''' yields the text rs holds after reading up to BufferSize bytes.
    ''' </summary>
    Public Overrides Function Read() As String

        If Not Me.IsOpen Then Return ""
        Dim res As String = ""
        Try
            If rs.Read(rs.BufferSize) > 0 Then
                res = rs.InputStreamString()
            Else
                res = ""
            End If
        Catch ex As Exception
            Return ""
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Sends Command.Value in chunks of at most MaxPacketSize characters, waiting PacketsInterval
    ''' ms between chunks and after the last one, and returns the result of the final rs.Write, or
    ''' False when the retry limit is hit.
    ''' </summary>
    Public Overrides Function Write(ByVal Command As CommCommand) As Boolean

        Dim DidAllsucceeded As Boolean = False

        Dim retry As Int64 = 0
        Dim ret As Boolean = False
        Dim pos As Int32 = 0
        Dim excpos As Int32 = 0

        Dim str As String
        Dim maxpacketsize As Int32
        Dim packetinterval As Int32
        ' Saved so that only the first chunk carries the RS-485 address and the port's own setting
        ' is back in place after every write.
        Dim request485 As Boolean = rs.Add485Address

        ' Packet limits apply only when Port232.Port is positive; otherwise both are zero and the
        ' whole command goes out in a single write.
        If Port232.Port > 0 Then
            maxpacketsize = Port232.MaxPacketSize
            packetinterval = Port232.PacketsInterval
        Else
            maxpacketsize = 0
            packetinterval = 0
        End If

        If Not Me.IsOpen Then Return False

        While (Not DidAllsucceeded)
            Try
                excpos = 0
                If pos < Command.Value.Length Then
                    ' Example with maxpacketsize 8 and a 20-character command: chunks start at 0,
                    ' 8 and 16, and the last one holds 4 characters; pos then becomes 24, which is
                    ' at least 20, so the next pass stops the loop.
                    If maxpacketsize > 0 AndAlso Command.Value.Substring(pos).Length > maxpacketsize Then
                        str = Command.Value.Substring(pos, maxpacketsize)
                        ' The index pos+maxpacketsize is always in range here because more than
                        ' maxpacketsize characters remain; the character after a chunk-ending CR
                        ' joins that chunk, and excpos makes pos skip it.
                        If Command.Value.Chars(pos + maxpacketsize - 1) = vbCr Then
                            str += Command.Value.Substring(pos + maxpacketsize, 1)
                            excpos = 1
                        End If
                    Else
                        str = Command.Value.Substring(pos)
                    End If

                    ' CByte throws OverflowException for characters above 255; the Catch counts
                    ' that as a failed attempt on the same chunk, so such a command ends with
                    ' False after four tries.
                    Dim bytes(str.Length - 1) As Byte
                    Dim t As Int32

                    For t = 0 To bytes.Length - 1
                        bytes(t) = CByte(AscW(str.Substring(t, 1)))
                    Next t
                    ' The RS-485 address goes only with the first chunk, because later chunks
                    ' continue the same message.
                    If pos = 0 Then
                        rs.Add485Address = request485
                    Else
                        rs.Add485Address = False
                    End If
                    ret = rs.Write(bytes)
                    rs.Add485Address = request485
                    If ret Then
                        If maxpacketsize > 0 Then
                            ' For the last, shorter chunk, pos overshoots the length, which still
                            ' ends the loop on the next pass.
                            pos += maxpacketsize + excpos
                        Else
                            pos += Command.Value.Length
                        End If

                        ' Resetting after each success makes the limit count consecutive failures
                        ' only.
                        retry = 0
                        If pos < Command.Value.Length Then
                            If packetinterval > 0 Then
                                System.Threading.Thread.Sleep(packetinterval) ' 200us di pausa con l'ftd2xx
                            End If

                        End If
                    Else
                        ' Unlike an exception, which retries the current chunk, a False from
                        ' rs.Write restarts the whole command from its first character.
                        retry += 1L
                        pos = 0
                        If retry > 3 Then Exit While
                    End If
                Else
                    ' An empty command reaches this branch at once and returns False, because ret
                    ' is never set.
                    DidAllsucceeded = True
                    If packetinterval > 0 Then
                        System.Threading.Thread.Sleep(packetinterval) ' 200us di pausa con l'ftd2xx
                    End If
                    Exit While

                End If


            Catch ex As Exception
                ' An exception retries the same chunk after 10 ms; four failures in a row end
                ' the loop and return False.
                rs.Add485Address = request485
                ret = False
                retry += 1L
                If retry > 3 Then Exit While
                System.Threading.Thread.Sleep(10)

            End Try
        End While

        Return ret

    End Function

    ''' <summary>
    ''' Retries only when rs.Write throws, making up to 11 attempts 10 ms apart; a False result is
    ''' returned at once, and there is no packet splitting or RS-485 flag handling.
    ''' </summary>
    Public Overloads Function Write(ByVal bytes() As Byte) As Boolean

        Dim ret As Boolean = False
        Dim Request_Sent As Boolean = False
        Dim retry As Int64 = 0

        If Not Me.IsOpen Then Return False

        While (Not Request_Sent)
            Try
                ret = rs.Write(bytes)
                Request_Sent = True
            Catch ex As Exception
                retry += 1L
                If retry > 10 Then Exit While
                System.Threading.Thread.Sleep(10)
            End Try
        End While
        Return ret

    End Function

    ''' <summary>
    ''' Uses the same retry rule as the byte overload; the string goes to rs.Write unchanged.
    ''' </summary>
    Public Overloads Function Write(ByVal str As String) As Boolean

        Dim ret As Boolean = False
        Dim Request_Sent As Boolean = False
        Dim retry As Int64 = 0

        If Not Me.IsOpen Then Return False

        While (Not Request_Sent)
            Try
                ret = rs.Write(str)
                Request_Sent = True
            Catch ex As Exception
                retry += 1L
                If retry > 10 Then Exit While
                System.Threading.Thread.Sleep(10)
            End Try
        End While
        Return ret

    End Function
    ''' <summary>
    ''' Unlike Read and Write, it does not check IsOpen first.
    ''' </summary>
    Public Overrides Function Purge() As Boolean
        Return rs.Purge()
    End Function


#Region " Help functions "

    ''' <summary>
    ''' Shows the settings dialog modally; only with use_stream is rs replaced by the XML the dialog
    ''' produces, and otherwise rs stays unchanged.
    ''' </summary>
    <CLSCompliant(False)>
    Public Sub Config(ByVal dict As Dictionary.Dictionary, Optional ByVal edit_enabled As Boolean = True, Optional ByVal config_file As String = "Port.xml", Optional ByVal use_stream As Boolean = False)
        Dim cfgform As FSerialPortConfig = New FSerialPortConfig(dict, edit_enabled, config_file, use_stream)
        cfgform.ShowDialog()
        If use_stream Then
            Dim str As String = cfgform.SerializedXml()
            rs = Rs232.DeSerializePortFromStream(str)
        End If
    End Sub

    ''' <summary>
    ''' Replaces rs completely, so open state and settings changed since the last load are not
    ''' carried over; OpenRetries is kept.
    ''' </summary>
    Public Sub ReloadProperties(ByVal str As String, ByVal use_stream As Boolean)
        If use_stream Then
            rs = Rs232.DeSerializePortFromStream(str)
        Else
            rs = Rs232.DeSerializePort(str)
        End If
    End Sub


    Public Overrides Function ToString() As String
        Return rs.ToString()
    End Function
    Public Function Properties() As String
        Return rs.Properties()
    End Function

    ''' <summary>
    ''' RX,Tx timeout
    ''' </summary>
    ''' <value>in millisecondi</value>
    ''' <returns>timeout in millisecondi</returns>
    Public Property RxTxTimeout() As Int32
        Set(ByVal value As Int32)
            rs.RxTxTimeout = value
        End Set
        Get
            Return rs.RxTxTimeout
        End Get
    End Property

    Public Property IPAddress() As String
        Set(ByVal value As String)
            rs.IPAddress = value
        End Set
        Get
            Return rs.IPAddress
        End Get
    End Property

    Public Property TCPPort() As Int32
        Set(ByVal value As Int32)
            rs.TCPPort = value
        End Set
        Get
            Return rs.TCPPort
        End Get
    End Property
    ''' <summary>
    ''' Aggiunge una linea di log alla comunicazione
    ''' </summary>
    Public Overrides Sub InsertDatalog(ByVal msg As String)
        ' Writes the line both to the base-class log and to the log kept by rs.
        MyBase.InsertDatalog(msg)
        rs.InsertLog(msg)
    End Sub

    Public ReadOnly Property CommunicationMedia() As Rs232.ComMedia
        Get
            Return rs.CommunicationMedia()
        End Get
    End Property


#End Region


End Class
