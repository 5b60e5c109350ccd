' Stand-in for the weighing instrument that 008_CalibrationTool calibrates: a small program that sits
' on one end of a pty pair made by socat (the tool opens the other end) and speaks the instrument's
' serial protocol from its own state. Wake-up: the address, then "WRJE" and CR. Frames: STX, address,
' packet id, JOB[,p1[,p2[,p3]]], XOR checksum as two hex digits, ETX. Each frame is acknowledged
' (ACK, or NAK on a bad checksum) and answered with STX, address, id, a two-digit error code ("00"
' when it went well), the fields, checksum and ETX. The load on each channel is set while it runs,
' by lines on its standard input (see README); SAVE keeps the setup in a file over a restart.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

Public Class PlatformSetup
    Public CalZoneG As String = "9.806"
    Public ChannelCount As Integer = 4
    Public ChannelType As Integer = 0
    Public Unit As Integer = 0
    Public DecimalPos As Integer = 0
    Public Rate As Integer = 50
    Public TrimWin As Integer = 8
    Public TrimAve As Integer = 4
    Public TrimPit As Integer = 1
    Public Gain As Integer = 64
    Public MultiRange As Integer = 0
    Public RangeCount As Integer = 1
    Public Ranges As Integer() = {3000, 0, 0}
    Public Divs As Integer() = {1, 0, 0}
    ''' <summary>Index of the last calibration point; 0 means not calibrated.</summary>
    Public CalPointCount As Integer = 0
    Public CalWeights As Integer() = New Integer(8) {}
    Public CalAdcs As Integer() = New Integer(8) {}
    Public Coeffs As Double() = Enumerable.Repeat(1.0, 16).ToArray()
End Class

Public Class InstrumentSetup
    Public UseZoneG As String = "9.806"
    Public DigitalCellBrand As Integer = 0
    Public PlatformCount As Integer = 1
    Public Platforms As PlatformSetup() = {New PlatformSetup, New PlatformSetup, New PlatformSetup, New PlatformSetup}
End Class

Public Class Instrument
    Public Const STX As Char = Chr(2), ETX As Char = Chr(3), ACK As Char = Chr(6), NAK As Char = Chr(21)
    Private Const COUNTS_PER_KG As Double = 50
    Private Const MOTION_MS As Integer = 1000

    Public ReadOnly Address As String
    Private ReadOnly m_SetupFile As String
    Private ReadOnly m_Port As Stream
    Private ReadOnly m_Output As Stream
    Private ReadOnly m_Random As New Random()
    Private m_Setup As InstrumentSetup
    Private m_Selected As Integer
    Private ReadOnly m_Loads(15) As Double
    Private m_LoadChanged As Date = Date.MinValue
    Private m_IsActive As Boolean
    Private m_LastTraffic As Date
    Private m_TimeoutSec As Integer = 10
    Private m_NakNext As Boolean
    Private m_ErrorNext As String
    Private m_ErrorJob As String
    Private m_LastId As Char
    Private m_LastJob As String
    Private m_LastAnswer As String
    ' Calibration and equalization under way
    Private m_CalWeights As Integer(), m_CalAdcs As Integer(), m_CalLast As Integer = -1
    Private m_EquZero As Integer(), m_EquDelta As Integer()

    ''' <summary>
    ''' Port and Output are the same serial line, read and written through a stream each (Mono's
    ''' FileStream would send its read buffer again along with a short write).
    ''' </summary>
    Public Sub New(ByVal Port As Stream, ByVal Output As Stream, ByVal Address As String, ByVal SetupFile As String)
        m_Port = Port
        m_Output = Output
        Me.Address = Address
        m_SetupFile = SetupFile
        m_Setup = New InstrumentSetup
        If File.Exists(SetupFile) Then
            Using Reader As New StreamReader(SetupFile)
                m_Setup = CType(New XmlSerializer(GetType(InstrumentSetup)).Deserialize(Reader), InstrumentSetup)
            End Using
        End If
    End Sub

    Private ReadOnly Property P() As PlatformSetup
        Get
            Return m_Setup.Platforms(m_Selected)
        End Get
    End Property

    ' ---- Commands from the standard input ----------------------------------------------------

    ''' <summary>
    ''' "load CH KG" puts KG on channel CH (1-based), "load KG" spreads KG over the channels of the
    ''' selected platform; "nak" refuses the next frame once, "error NN [JOB]" answers the next frame
    ''' (the next JOB frame) with error code NN.
    ''' </summary>
    Public Function Command(ByVal Line As String) As String
        Dim Words As String() = Line.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If Words.Length = 0 Then Return ""
        SyncLock Me
            Select Case Words(0).ToLowerInvariant()
                Case "load"
                    If Words.Length = 2 Then
                        For c As Integer = 0 To 15
                            m_Loads(c) = If(c < P.ChannelCount, Num(Words(1)) / P.ChannelCount, 0)
                        Next
                    ElseIf Words.Length = 3 Then
                        m_Loads(CInt(Words(1)) - 1) = Num(Words(2))
                    Else
                        Return "usage: load [CHANNEL] KG"
                    End If
                    m_LoadChanged = Now
                    Return "loads (kg): " & String.Join(" ", m_Loads.Take(P.ChannelCount).Select(Function(l) l.ToString(CultureInfo.InvariantCulture)))
                Case "nak"
                    m_NakNext = True
                    Return "the next frame is refused with NAK"
                Case "error"
                    m_ErrorNext = Words(1)
                    m_ErrorJob = If(Words.Length > 2, Words(2), Nothing)
                    Return "the next " & If(m_ErrorJob, "") & " frame is answered with error " & Words(1)
            End Select
        End SyncLock
        Return "unknown: " & Line
    End Function

    Private Shared Function Num(ByVal Text As String) As Double
        Return Double.Parse(Text, CultureInfo.InvariantCulture)
    End Function

    ' ---- Measurement -------------------------------------------------------------------------

    Public Function ChannelAdc(ByVal c As Integer) As Integer
        Return CInt(2000 + 150 * c + m_Loads(c) * COUNTS_PER_KG * (1 + 0.03 * c)) + m_Random.Next(-2, 3)
    End Function

    ''' <summary>The platform's ADC count: the channels weighted by their equalization coefficients.</summary>
    Public Function TotalAdc() As Integer
        Dim Sum As Double = 0
        For c As Integer = 0 To P.ChannelCount - 1
            Sum += P.Coeffs(c) * ChannelAdc(c)
        Next
        Return CInt(Sum)
    End Function

    Private Shared Function Microvolts(ByVal Adc As Integer) As Integer
        Return CInt(Adc * 5000.0 / 1073741.824)
    End Function

    ''' <summary>
    ''' The weight, in units of the last decimal, interpolated between the calibration points and
    ''' rounded to the division of its range.
    ''' </summary>
    Public Function Weight(ByVal Adc As Integer) As Integer
        If P.CalPointCount < 1 Then Return 0
        Dim i As Integer = 0
        While i < P.CalPointCount - 1 AndAlso Adc > P.CalAdcs(i + 1)
            i += 1
        End While
        Dim Exact As Double = P.CalWeights(i) + (Adc - P.CalAdcs(i)) * (P.CalWeights(i + 1) - P.CalWeights(i)) / CDbl(P.CalAdcs(i + 1) - P.CalAdcs(i))
        Dim Div As Integer = Division(Exact)
        Return CInt(Math.Round(Exact / Div)) * Div
    End Function

    Private Function Division(ByVal Value As Double) As Integer
        For r As Integer = 0 To P.RangeCount - 1
            If Value <= P.Ranges(r) OrElse r = P.RangeCount - 1 Then Return Math.Max(1, P.Divs(r))
        Next
        Return 1
    End Function

    Private Function Status(ByVal Value As Integer) As String
        Dim Bits As Integer = 0
        If P.CalPointCount >= 1 Then
            Bits = Bits Or 256
            If Math.Abs(Value) * 2 < Division(0) Then Bits = Bits Or 1024
            If Value > P.Ranges(P.RangeCount - 1) + 9 * Division(Value) Then Bits = Bits Or 4
        End If
        If (Now - m_LoadChanged).TotalMilliseconds < MOTION_MS Then Bits = Bits Or 512
        Return Hex(Bits)
    End Function

    ' ---- Protocol ----------------------------------------------------------------------------

    Public Shared Function Checksum(ByVal Text As String) As String
        Dim Sum As Integer = 0
        For Each c As Char In Text
            Sum = Sum Xor AscW(c)
        Next
        Return Hex(Sum And &HFF).PadLeft(2, "0"c)
    End Function

    Private Sub Send(ByVal Text As String)
        Dim Bytes As Byte() = Encoding.ASCII.GetBytes(Text)
        m_Output.Write(Bytes, 0, Bytes.Length)
        m_Output.Flush()
    End Sub

    ''' <summary>Serves the port until it closes.</summary>
    Public Sub Run()
        Dim Frame As StringBuilder = Nothing
        Dim Line As New StringBuilder
        Do
            Dim b As Integer = m_Port.ReadByte()
            If b < 0 Then Exit Do
            Dim c As Char = Chr(b)
            SyncLock Me
                Select Case c
                    Case STX
                        Frame = New StringBuilder(STX)
                    Case ETX
                        If Frame IsNot Nothing Then OnFrame(Frame.ToString())
                        Frame = Nothing
                    Case NAK
                        If m_LastAnswer IsNot Nothing Then Send(m_LastAnswer)
                    Case ACK
                    Case vbCr
                        OnWakeUp(Line.ToString())
                        Line.Clear()
                    Case Else
                        If Frame IsNot Nothing Then Frame.Append(c) Else Line.Append(c)
                End Select
            End SyncLock
        Loop
    End Sub

    ''' <summary>"WRJE" alone, or after this instrument's address, opens the protocol.</summary>
    Private Sub OnWakeUp(ByVal Line As String)
        If Not Line.EndsWith("WRJE") Then Return
        Dim Prefix As String = Line.Substring(0, Line.Length - 4)
        m_IsActive = (Prefix = "" Or Prefix = Address)
        m_LastTraffic = Now
    End Sub

    Private Sub OnFrame(ByVal Frame As String)
        If Frame.Length < 6 Then Return
        Dim Content As String = Frame.Substring(0, Frame.Length - 2)
        If Checksum(Content) <> Frame.Substring(Frame.Length - 2) Then
            Send(NAK)
            Return
        End If
        If Content.Substring(1, 2) <> Address Then Return
        If Not m_IsActive OrElse (Now - m_LastTraffic).TotalSeconds > m_TimeoutSec Then
            m_IsActive = False
            Return
        End If
        m_LastTraffic = Now
        If m_NakNext Then
            m_NakNext = False
            Send(NAK)
            Return
        End If
        Dim Id As Char = Content(3)
        Dim Job As String = Content.Substring(4)
        ' A frame sent again with the same id is answered again, not carried out twice.
        If Not (Id = m_LastId AndAlso Job = m_LastJob AndAlso m_LastAnswer IsNot Nothing) Then
            Dim Fields As New List(Of String)
            Dim ErrorCode As String
            Try
                ErrorCode = Execute(Job.Split(","c), Fields)
            Catch ex As Exception
                ErrorCode = "02"
                Fields.Clear()
            End Try
            If m_ErrorNext IsNot Nothing AndAlso (m_ErrorJob Is Nothing OrElse Job.StartsWith(m_ErrorJob)) Then
                ErrorCode = m_ErrorNext
                m_ErrorNext = Nothing
            End If
            If ErrorCode <> "00" Then Fields.Clear()
            Dim Answer As String = STX & Address & Id & ErrorCode & String.Concat(Fields.Select(Function(f) "," & f))
            m_LastAnswer = Answer & Checksum(Answer) & ETX
            m_LastId = Id
            m_LastJob = Job
            Console.WriteLine(Job & " -> " & ErrorCode & String.Concat(Fields.Select(Function(f) " " & f)))
        End If
        Send(ACK & m_LastAnswer)
        If Job = "QUIT" Then m_IsActive = False
    End Sub

    Private Shared Function Arg(ByVal Words As String(), ByVal i As Integer) As Integer
        Return Integer.Parse(Words(i), CultureInfo.InvariantCulture)
    End Function

    Private Shared Function IsG(ByVal Text As String) As Boolean
        Dim g As Double
        Return Double.TryParse(Text.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, g) AndAlso g >= 9.75 AndAlso g <= 9.85
    End Function

    ''' <summary>Carries out one job and returns its error code; queries add their fields.</summary>
    Private Function Execute(ByVal Words As String(), ByVal Fields As List(Of String)) As String
        Dim n As Integer = Words.Length - 1
        Select Case Words(0)
            Case "HWINFO?"
                Fields.AddRange({"1", "SN" & Address & "0815", "0"})
            Case "VERSION?"
                Fields.AddRange({"2.01", "01.06.06", "3"})
            Case "HIRES", "TIMEOUT"
                If Words(0) = "TIMEOUT" Then m_TimeoutSec = Arg(Words, 1)
            Case "MAXPLNUM?"
                Fields.Add(CStr(m_Setup.Platforms.Length))
            Case "PLNUM?"
                Fields.Add(CStr(m_Setup.PlatformCount))
            Case "PLNUM"
                If Arg(Words, 1) < 1 Or Arg(Words, 1) > m_Setup.Platforms.Length Then Return "02"
                m_Setup.PlatformCount = Arg(Words, 1)
            Case "PL"
                If Arg(Words, 1) < 0 Or Arg(Words, 1) >= m_Setup.PlatformCount Then Return "02"
                m_Selected = Arg(Words, 1)
            Case "USEZONE?"
                Fields.Add(m_Setup.UseZoneG)
            Case "USEZONE"
                If Not IsG(Words(1)) Then Return "02"
                m_Setup.UseZoneG = Words(1)
            Case "DCBRAND?"
                Fields.Add(CStr(m_Setup.DigitalCellBrand))
            Case "DCBRAND"
                m_Setup.DigitalCellBrand = Arg(Words, 1)
            Case "CALZONE?"
                Fields.Add(P.CalZoneG)
            Case "CALZONE"
                If Not IsG(Words(1)) Then Return "02"
                P.CalZoneG = Words(1)
            Case "CHNUM?"
                Fields.Add(CStr(P.ChannelCount))
            Case "CHNUM"
                If Arg(Words, 1) < 1 Or Arg(Words, 1) > 16 Then Return "02"
                P.ChannelCount = Arg(Words, 1)
            Case "CHTYPE?"
                Fields.Add(CStr(P.ChannelType))
            Case "CHTYPE"
                If Arg(Words, 1) < 0 Or Arg(Words, 1) > 2 Then Return "02"
                P.ChannelType = Arg(Words, 1)
            Case "UM?"
                Fields.Add(CStr(P.Unit))
            Case "UM"
                P.Unit = Arg(Words, 1)
            Case "DECPOS?"
                Fields.Add(CStr(P.DecimalPos))
            Case "DECPOS"
                If Arg(Words, 1) < 0 Or Arg(Words, 1) > 3 Then Return "02"
                P.DecimalPos = Arg(Words, 1)
            Case "RATE?"
                Fields.Add(CStr(P.Rate))
            Case "RATE"
                P.Rate = Arg(Words, 1)
            Case "TRIM?"
                Fields.AddRange({CStr(P.TrimWin), CStr(P.TrimAve), CStr(P.TrimPit)})
            Case "TRIM"
                P.TrimWin = Arg(Words, 1) : P.TrimAve = Arg(Words, 2) : P.TrimPit = Arg(Words, 3)
            Case "GAIN?"
                Fields.Add(CStr(P.Gain))
            Case "RANGE?"
                Dim r As Integer = Arg(Words, 1)
                If r < 1 Or r > P.RangeCount Then Return "80"
                Fields.AddRange({CStr(P.Ranges(r - 1)), CStr(P.Divs(r - 1))})
            Case "RANGE"
                ' The tool sends the ranges from the first on, so range r ends the list.
                Dim r As Integer = Arg(Words, 1)
                If r < 1 Or r > 3 Or Arg(Words, 2) <= 0 Or Arg(Words, 3) <= 0 Then Return "02"
                P.Ranges(r - 1) = Arg(Words, 2) : P.Divs(r - 1) = Arg(Words, 3)
                P.RangeCount = r
            Case "MULRANGE?"
                Fields.Add(CStr(P.MultiRange))
            Case "MULRANGE"
                If Arg(Words, 1) < 0 Or Arg(Words, 1) > 2 Then Return "02"
                P.MultiRange = Arg(Words, 1)
                If P.MultiRange = 0 Then P.RangeCount = 1
            Case "FILTERED?"
                Dim Adc As Integer = TotalAdc()
                Fields.AddRange({Status(Weight(Adc)), CStr(Adc), CStr(Microvolts(Adc))})
            Case "WEIGHT?"
                Dim Value As Integer = Weight(TotalAdc())
                Fields.AddRange({Status(Value), CStr(Value), "0"})
            Case "CHFILTERED?"
                Dim c As Integer = Arg(Words, 1)
                If c < 0 Or c >= P.ChannelCount Then Return "02"
                Dim Adc As Integer = ChannelAdc(c)
                Fields.AddRange({Status(Weight(TotalAdc())), CStr(Adc), CStr(Microvolts(Adc)), CStr(c)})
            Case "CALPOINT?"
                Dim i As Integer = Arg(Words, 1)
                If i < 0 Or i > 8 Then Return "02"
                If m_CalWeights IsNot Nothing Then
                    Fields.AddRange({CStr(m_CalWeights(i)), CStr(m_CalAdcs(i))})
                ElseIf i <= P.CalPointCount Then
                    Fields.AddRange({CStr(P.CalWeights(i)), CStr(P.CalAdcs(i))})
                Else
                    Fields.AddRange({"0", "0"})
                End If
            Case "CALINIT"
                m_CalWeights = New Integer(8) {}
                m_CalAdcs = New Integer(8) {}
                m_CalLast = -1
            Case "CALZERO"
                If m_CalWeights Is Nothing Then Return "03"
                m_CalWeights(0) = 0 : m_CalAdcs(0) = TotalAdc() : m_CalLast = 0
            Case "CALLOAD"
                Dim i As Integer = Arg(Words, 1)
                If m_CalWeights Is Nothing Or m_CalLast < 0 Then Return "03"
                If i < 1 Or i > 8 Or i > m_CalLast + 1 Then Return "02"
                Dim Adc As Integer = TotalAdc()
                If Adc <= m_CalAdcs(i - 1) Or Arg(Words, 2) <= m_CalWeights(i - 1) Then Return "10"
                m_CalWeights(i) = Arg(Words, 2) : m_CalAdcs(i) = Adc : m_CalLast = i
            Case "CALPOINT"
                Dim i As Integer = Arg(Words, 1)
                If m_CalWeights Is Nothing Then Return "03"
                If i < 0 Or i > 8 Then Return "02"
                m_CalWeights(i) = Arg(Words, 2) : m_CalAdcs(i) = Arg(Words, 3)
                m_CalLast = Math.Max(m_CalLast, i)
            Case "CALEND"
                If m_CalWeights Is Nothing OrElse m_CalLast < 1 Then Return "03"
                For i As Integer = 1 To m_CalLast
                    If m_CalAdcs(i) <= m_CalAdcs(i - 1) Or m_CalWeights(i) <= m_CalWeights(i - 1) Then Return "10"
                Next
                P.CalWeights = m_CalWeights : P.CalAdcs = m_CalAdcs : P.CalPointCount = m_CalLast
                m_CalWeights = Nothing
            Case "CALCANC"
                m_CalWeights = Nothing
            Case "CALZEROMOD"
                If P.CalPointCount < 1 Then Return "03"
                Dim Shift As Integer = TotalAdc() - P.CalAdcs(0)
                For i As Integer = 0 To P.CalPointCount
                    P.CalAdcs(i) += Shift
                Next
            Case "EQUINIT"
                m_EquZero = Nothing
                m_EquDelta = New Integer(P.ChannelCount - 1) {}
            Case "EQUZERO"
                If m_EquDelta Is Nothing Then Return "03"
                m_EquZero = Enumerable.Range(0, P.ChannelCount).Select(Function(c) ChannelAdc(c)).ToArray()
            Case "EQULOAD"
                Dim c As Integer = Arg(Words, 1)
                If m_EquZero Is Nothing Then Return "03"
                If c < 0 Or c >= P.ChannelCount Then Return "02"
                Dim Delta As Integer = ChannelAdc(c) - m_EquZero(c)
                If Delta < 1000 Then Return "20"
                m_EquDelta(c) = Delta
            Case "EQUEND"
                If m_EquZero Is Nothing OrElse m_EquDelta.Any(Function(d) d = 0) Then Return "03"
                Dim Mean As Double = m_EquDelta.Average()
                For c As Integer = 0 To P.ChannelCount - 1
                    P.Coeffs(c) = Mean / m_EquDelta(c)
                Next
                m_EquZero = Nothing : m_EquDelta = Nothing
            Case "EQUCANC"
                m_EquZero = Nothing : m_EquDelta = Nothing
            Case "EQUCOEFF?"
                Dim c As Integer = Arg(Words, 1)
                If c < 0 Or c > 15 Then Return "02"
                Fields.Add(P.Coeffs(c).ToString("0.00000", CultureInfo.InvariantCulture))
            Case "SAVE"
                Using Writer As New StreamWriter(m_SetupFile)
                    Dim Serializer As New XmlSerializer(GetType(InstrumentSetup))
                    Serializer.Serialize(Writer, m_Setup)
                End Using
            Case "DEFAULT"
                m_Setup = New InstrumentSetup
                m_Selected = 0
            Case "QUIT"
            Case Else
                Return "01"
        End Select
        Return "00"
    End Function
End Class

Public Module Program
    ''' <summary>
    ''' CalibrationInstrument PORT [ADDRESS [SETUPFILE]]: serves PORT (the instrument's end of the
    ''' pty pair) as instrument ADDRESS (default 01), keeping SAVEd setups in SETUPFILE (default
    ''' instrument-ADDRESS.xml beside the program), and takes load commands on its standard input.
    ''' </summary>
    Public Function Main(ByVal Args As String()) As Integer
        If Args.Length < 1 Then
            Console.Error.WriteLine("usage: CalibrationInstrument PORT [ADDRESS [SETUPFILE]]")
            Return 2
        End If
        Dim Address As String = If(Args.Length > 1, Args(1), "01")
        Dim SetupFile As String = If(Args.Length > 2, Args(2), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "instrument-" & Address & ".xml"))
        Using Port As New FileStream(Args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1),
              Output As New FileStream(Args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            Dim Device As New Instrument(Port, Output, Address, SetupFile)
            Dim Input As New Threading.Thread(
                Sub()
                    Dim Line As String = Console.ReadLine()
                    While Line IsNot Nothing
                        Console.WriteLine(Device.Command(Line))
                        Line = Console.ReadLine()
                    End While
                End Sub)
            Input.IsBackground = True
            Input.Start()
            Console.WriteLine("instrument " & Address & " on " & Args(0))
            Device.Run()
        End Using
        Return 0
    End Function
End Module
