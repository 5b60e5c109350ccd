' Stand-in for a weighing instrument on a serial line, which is not to be had here. The programs
' reach it through Rs232's socket medium (Port.xml: Com_Socket, 127.0.0.1 and the port given on
' the command line). It keeps its own state and answers from it the ASCII command lines of
' 007_DallazaInstruments (one line each, ending in CRLF):
'   VER, RELF, SN, READ, TARE, ZERO, PID, BAUD4, EEPRES, EERECS, EEFORMAT, EERREC,nnn, BRIDGE[n]
' and those of its memory (setup, archives, formats, headings: InstrumentMemory.vb), and ERRnn for
' what it refuses: ERR01 an unknown command, ERR03 a refused one (unstable weight, zero out of
' range, weighing of nothing), ERR31 a record that is not there, ERR39 an empty list.
' Its weight is set while it runs from its console ("w 12.5", "u" unstable, "s" stable, "p" its
' print key: a weighing into the list, "total" closes a group, "list" asks the program to read the
' list: the next READ answers WEIGHLIST, "password setup|format <value>" sets a password, "q"
' quits) or from a file it watches ("12.5" or "12.5 u").
' BRIDGEn bridges the line to a SETH USB module (SethModule.vb) with a folder as its disk.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Partial Public Class Instrument
    Public Const Firmware As String = "DFWSTAND 01.02.03"
    ' Hardware 01, legal 00, release 01.02.03, name, language, key and pic levels, COM data.
    Public Const Release As String = "0100010203STANDIN EN001100110011"
    Public Const SerialNumber As String = "123456"
    Public Const Capacity As Decimal = 150D
    Public Const Decimals As Integer = 2
    Public Const Unit As String = "kg"

    Private ReadOnly mLock As New Object
    Private mLoad As Decimal        ' what lies on the platform
    Private mZero As Decimal        ' the load taken as zero
    Private mTare As Decimal
    Private mStable As Boolean = True
    Private mPid As Integer
    Private ReadOnly mList As New List(Of String)
    Private mBaud As Integer = 9600
    Private mListener As TcpListener

    Public ReadOnly Property Baud() As Integer
        Get
            Return mBaud
        End Get
    End Property

    ''' <summary>
    ''' Listens on 127.0.0.1:port (0 takes a free one) and serves each client on its own thread.
    ''' Returns the port.
    ''' </summary>
    Public Function Listen(ByVal port As Integer) As Integer
        mListener = New TcpListener(IPAddress.Loopback, port)
        mListener.Start()
        Dim t As New Threading.Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
        Return CType(mListener.LocalEndpoint, IPEndPoint).Port
    End Function

    Public Sub [Stop]()
        mListener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client As TcpClient = mListener.AcceptTcpClient()
                Dim t As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>
    ''' The bridge ports (BRIDGE answers their number): 1 printer, 2 AUX, 3 USB key, 4 SD card. A
    ''' SETH module with the disk folder answers on each of them.
    ''' </summary>
    Public Const BridgePorts As Integer = 4
    Public Shared BridgeIdleSeconds As Double = 10
    Private ReadOnly mSeth As SethModule

    ''' <summary>
    ''' Command lines end in LF. After an OK to BRIDGEn the line goes to the SETH module until it
    ''' has been idle for BridgeIdleSeconds.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim line As New StringBuilder
                Dim bridgedSince As DateTime = DateTime.MinValue
                Do
                    If Not stream.DataAvailable Then
                        If client.Client.Poll(0, SelectMode.SelectRead) AndAlso client.Available = 0 Then Exit Do
                        If bridgedSince <> DateTime.MinValue AndAlso (DateTime.Now - bridgedSince).TotalSeconds > BridgeIdleSeconds Then bridgedSince = DateTime.MinValue
                        Threading.Thread.Sleep(2)
                        Continue Do
                    End If
                    Dim b As Integer = stream.ReadByte()
                    If b < 0 Then Exit Do
                    Dim reply As Byte() = Nothing
                    If bridgedSince <> DateTime.MinValue Then
                        bridgedSince = DateTime.Now
                        SyncLock mLock
                            reply = mSeth.Receive(CByte(b))
                        End SyncLock
                    ElseIf b = 10 Then
                        Dim text As String = line.ToString().TrimEnd(ChrW(13))
                        Dim r As String = Answer(text)
                        If r = "OK" & vbCrLf AndAlso text.StartsWith("BRIDGE") Then bridgedSince = DateTime.Now
                        reply = Encoding.GetEncoding(28591).GetBytes(r)
                        line.Clear()
                    Else
                        line.Append(ChrW(b))
                    End If
                    If reply IsNot Nothing Then stream.Write(reply, 0, reply.Length)
                Loop
            End Using
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' The protocol handler: the reply, CRLF included, to one command line.
    ''' </summary>
    Public Function Answer(ByVal line As String) As String
        SyncLock mLock
            Dim parts As String() = line.Split(","c)
            Select Case parts(0)
                Case "VER" : Return "VER," & Firmware & vbCrLf
                Case "RELF" : Return "RELF," & Release & vbCrLf
                Case "SN" : Return "SN: " & SerialNumber & vbCrLf
                Case "READ"
                    If mListRequest Then
                        mListRequest = False
                        Return "WEIGHLIST" & vbCrLf
                    End If
                    Return "READ" & StabilityCode() & ",1," & Field(Gross - mTare) & Unit & vbCrLf
                Case "BRIDGE" : Return "BRIDGE:" & BridgePorts & vbCrLf
                Case "BRIDGE1", "BRIDGE2", "BRIDGE3", "BRIDGE4" : Return "OK" & vbCrLf
                Case "TARE"
                    If Not mStable OrElse Gross < 0 Then Return "ERR03" & vbCrLf
                    mTare = Gross
                    Return "OK" & vbCrLf
                Case "ZERO"
                    If Not mStable OrElse Math.Abs(mLoad) > Capacity * 0.02D Then Return "ERR03" & vbCrLf
                    mZero = mLoad
                    mTare = 0
                    Return "OK" & vbCrLf
                Case "PID" : Return Weighing()
                Case "BAUD4"
                    mBaud = 115200
                    Return "OK" & vbCrLf
                Case "EEPRES" : Return "OK" & vbCrLf
                Case "EERECS"
                    If mList.Count = 0 Then Return "ERR39" & vbCrLf
                    Return "EERECS," & mList.Count.ToString("000") & vbCrLf
                Case "EEFORMAT"
                    mList.Clear()
                    Return "OK" & vbCrLf
                Case "EERREC"
                    Dim n As Integer
                    If parts.Length < 2 OrElse Not Integer.TryParse(parts(1), n) OrElse n < 1 OrElse n > mList.Count Then Return "ERR31" & vbCrLf
                    Return mList(n - 1)
            End Select
            Return MemoryAnswer(line, parts)
        End SyncLock
    End Function

    ''' <summary>
    ''' A console or file command: "w 12.5" sets the load, "u"/"s" the stability, "total" makes the
    ''' last weighing the closing record of its group, "p" weighs, "list" asks for the list. Returns what to show.
    ''' </summary>
    Public Function Command(ByVal line As String) As String
        Dim words As String() = line.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return ""
        SyncLock mLock
            Select Case words(0).ToLowerInvariant()
                Case "w", "weight"
                    Dim value As Decimal
                    If words.Length < 2 OrElse Not Decimal.TryParse(words(1), NumberStyles.Number, CultureInfo.InvariantCulture, value) Then Return "weight?"
                    mLoad = value
                    If words.Length > 2 Then mStable = Not words(2).StartsWith("u", StringComparison.OrdinalIgnoreCase)
                Case "u" : mStable = False
                Case "s" : mStable = True
                Case "p", "print"
                    If Weighing().StartsWith("ERR") Then Return "no weighing: unstable or nothing on the platform"
                Case "list" : mListRequest = True
                Case "total"
                    ' The last weighing closes its group: the program adds up the group's nets.
                    If mList.Count > 0 Then
                        Dim last As String = mList(mList.Count - 1)
                        last = last.Substring(0, last.IndexOf("CRC=")).Replace("SCALE 1" & vbCrLf, "SCALE 1*" & vbCrLf)
                        mList(mList.Count - 1) = WithCrc(last)
                    End If
                Case "password"
                    ' "password setup 1234", "password format 42"; "password setup -" and
                    ' "password format 0" ask none.
                    If words.Length < 3 Then Return "password setup|format <value>"
                    If words(1) = "format" Then FormatPassword = CInt(Val(words(2))) Else SetupPassword = If(words(2) = "-", "", words(2))
                    Return "setup password '" & SetupPassword & "', format password " & FormatPassword
                Case Else
                    Return "commands: w <weight> [u], u, s, p, total, list, password setup|format <value>, q"
            End Select
            Return "gross " & Field(Gross).Trim & " " & Unit & ", tare " & Field(mTare).Trim & ", net " & Field(Gross - mTare).Trim & IIf(mStable, " (stable)", " (unstable)")
        End SyncLock
    End Function

    Private mListRequest As Boolean

    Private ReadOnly Property Gross() As Decimal
        Get
            Return mLoad - mZero
        End Get
    End Property

    Private Function StabilityCode() As String
        Return IIf(mStable, "ST", "US")
    End Function

    Private Shared Function Field(ByVal value As Decimal) As String
        Return value.ToString("F" & Decimals, CultureInfo.InvariantCulture).PadLeft(10)
    End Function

    ''' <summary>
    ''' A weighing: the alibi record (PID number rising by one) and a record in the weigh list.
    ''' </summary>
    Private Function Weighing() As String
        If Not mStable OrElse Gross <= 0 Then Return "ERR03" & vbCrLf
        mPid += 1
        Dim net As Decimal = Gross - mTare
        mList.Add(ListRecord(mList.Count + 1, False, Gross, mTare, net))
        Return "PID" & StabilityCode() & ",1," & Field(Gross) & Unit & ",  " & Field(mTare) & Unit & ",00000-" & mPid.ToString("000000") & vbCrLf
    End Function

    ''' <summary>
    ''' A weigh list record as EERREC,nnn returns it: the echo, two heading lines, the scale ("1*" on
    ''' a closing record), date and time, gross/tare/net (net alone without tare), and CRC=XX, the
    ''' sum of all characters before it, mod 256.
    ''' </summary>
    Private Shared Function ListRecord(ByVal n As Integer, ByVal closing As Boolean, ByVal gross As Decimal, ByVal tare As Decimal, ByVal net As Decimal) As String
        Dim sb As New StringBuilder
        sb.Append("EERREC," & n.ToString("000") & vbCrLf)
        sb.Append("WEIGH LIST" & vbCrLf)
        sb.Append("RECORD " & n.ToString("000") & vbCrLf)
        sb.Append("SCALE 1" & IIf(closing, "*", "") & vbCrLf)
        sb.Append(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & vbCrLf)
        If tare <> 0 Then
            sb.Append("GROSS " & Field(gross).Trim & " " & Unit & vbCrLf)
            sb.Append("TARE " & Field(tare).Trim & " " & Unit & vbCrLf)
        End If
        sb.Append("NET " & Field(net).Trim & " " & Unit & vbCrLf)
        Return WithCrc(sb.ToString())
    End Function

    Private Shared Function WithCrc(ByVal record As String) As String
        Dim sum As Integer = 0
        For Each c As Char In record
            sum = (sum + AscW(c)) Mod 256
        Next
        Return record & "CRC=" & sum.ToString("X2") & vbCrLf
    End Function
End Class

Public Module Program
    ''' <summary>
    ''' Instrument.exe [port [weight file [disk folder [driver file]]]]: port 4001, weight.txt and
    ''' usbdisk in the current folder and STANDIN010203EN.XML beside the program unless given.
    ''' </summary>
    Public Function Main(ByVal args As String()) As Integer
        Dim port As Integer = 4001
        If args.Length > 0 Then port = Integer.Parse(args(0))
        Dim weightFile As String = If(args.Length > 1, args(1), "weight.txt")
        Dim disk As String = If(args.Length > 2, args(2), "usbdisk")
        Dim inst As Instrument = If(args.Length > 3, New Instrument(disk, args(3)), New Instrument(disk))
        port = inst.Listen(port)
        Console.WriteLine("Instrument stand-in on 127.0.0.1:" & port & ", weight file " & Path.GetFullPath(weightFile) & ", USB disk " & Path.GetFullPath(disk))
        Dim watcher As New Threading.Thread(Sub() Watch(inst, weightFile)) With {.IsBackground = True}
        watcher.Start()
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then
                Threading.Thread.Sleep(Threading.Timeout.Infinite)
            ElseIf line.Trim().ToLowerInvariant() = "q" Then
                Exit Do
            Else
                Console.WriteLine(inst.Command(line))
            End If
        Loop
        inst.Stop()
        Return 0
    End Function

    ''' <summary>
    ''' Applies the file's text ("12.5" or "12.5 u") as "w" each time the file changes.
    ''' </summary>
    Private Sub Watch(ByVal inst As Instrument, ByVal file As String)
        Dim last As DateTime = DateTime.MinValue
        Do
            Try
                If IO.File.Exists(file) AndAlso IO.File.GetLastWriteTimeUtc(file) <> last Then
                    last = IO.File.GetLastWriteTimeUtc(file)
                    Console.WriteLine(inst.Command("w " & IO.File.ReadAllText(file)))
                End If
            Catch ex As IOException
            End Try
            Threading.Thread.Sleep(200)
        Loop
    End Sub
End Module
