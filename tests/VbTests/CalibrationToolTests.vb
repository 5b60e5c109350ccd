Imports System.IO
Imports System.Xml.Serialization
Imports CalibrationTool
Imports Xunit

''' <summary>
''' Starts a socat pty pair and the stand-in instrument (stubs/CalibrationInstrument) on one end, for
''' the tests that talk to it through 008's W06RJE on the other end.
''' </summary>
Public Class InstrumentFixture
    Implements IDisposable

    ''' <summary>
    ''' PortName is the symlink to the socat end the tool opens. The instrument's link has the same
    ''' base name with "_instrument".
    ''' </summary>
    Public ReadOnly PortName As String
    ''' <summary>
    ''' The configuration is read once from _CaToolCnf.xct and shared by every test of the class.
    ''' </summary>
    Public ReadOnly Config As CaToolConfig
    Private ReadOnly m_Socat As Process
    Private ReadOnly m_Instrument As Process

    ''' <summary>
    ''' Config files are expected beside the test assembly, and the instrument executable is found
    ''' relative to it.
    ''' </summary>
    Public Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(InstrumentFixture).Assembly.Location)

    Public Sub New()
        Using Reader As New StreamReader(Path.Combine(Folder, "_CaToolCnf.xct"))
            Config = CType(New XmlSerializer(GetType(CaToolConfig)).Deserialize(Reader), CaToolConfig)
        End Using
        ' A GUID in the base name keeps parallel runs from sharing links.
        Dim Name As String = Path.Combine(Path.GetTempPath(), "caltool_" & Guid.NewGuid().ToString("N"))
        PortName = Name & "_tool"
        ' socat makes two connected pseudo-terminals in raw mode with echo off, so frame bytes
        ' pass unchanged, and symlinks them at the two paths.
        m_Socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & PortName & " pty,raw,echo=0,link=" & Name & "_instrument") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' Polls every 50 ms, for up to five seconds, until both links exist.
        Dim Waited As Integer = 0
        While Not (File.Exists(PortName) And File.Exists(Name & "_instrument")) And Waited < 5000
            Threading.Thread.Sleep(50) : Waited += 50
        End While
        ' The executable is resolved four folders above the test output.
        Dim Exe As String = Path.GetFullPath(Path.Combine(Folder, "..", "..", "..", "..", "stubs", "CalibrationInstrument", "bin", "Debug", "CalibrationInstrument.exe"))
        ' Mono runs the instrument on its end of the pair with the same "01" that Connection
        ' passes to W06RJE, plus a setup file beside the links.
        m_Instrument = Process.Start(New ProcessStartInfo("mono", """" & Exe & """ " & Name & "_instrument 01 " & Name & "_setup.xml") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' The first line the instrument prints counts as ready, and the wait gives up after ten
        ' seconds. Later lines only set the event again.
        Dim Ready As New Threading.ManualResetEvent(False)
        AddHandler m_Instrument.OutputDataReceived, Sub(s, e) Ready.Set()
        m_Instrument.BeginOutputReadLine()
        Ready.WaitOne(10000)
    End Sub

    ''' <summary>A line for the stand-in's standard input, such as "load 1000" or "nak".</summary>
    Public Sub Command(ByVal Line As String)
        ' Flush sends the line at once. The 200 ms pause gives the instrument time to act before
        ' the next frame.
        m_Instrument.StandardInput.WriteLine(Line)
        m_Instrument.StandardInput.Flush()
        Threading.Thread.Sleep(200)
    End Sub

    ''' <summary>
    ''' Any process still running is killed, the instrument first, then any link socat left behind
    ''' is removed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Started As Process In {m_Instrument, m_Socat}
            If Not Started.HasExited Then Started.Kill()
        Next
        For Each Link As String In {PortName, PortName.Replace("_tool", "_instrument")}
            If File.Exists(Link) Then File.Delete(Link)
        Next
    End Sub
End Class

''' <summary>
''' As a class fixture, one socat pair and one instrument serve every test here, and xUnit passes
''' the fixture to the constructor.
''' </summary>
Public Class CalibrationToolTests
    Implements IClassFixture(Of InstrumentFixture)

    Private ReadOnly m_Fixture As InstrumentFixture

    Public Sub New(ByVal Fixture As InstrumentFixture)
        m_Fixture = Fixture
    End Sub

    ''' <summary>W06RJE with its frame helpers in reach.</summary>
    Private Class Connection
        Inherits W06RJE
        ''' <summary>
        ''' The form is kept so Disconnect can dispose it along with the connection.
        ''' </summary>
        Public ReadOnly Form As CaToolForm

        Public Sub New(ByVal Form As CaToolForm)
            MyBase.New(Form, "01")
            Me.Form = Form
        End Sub

        ''' <summary>
        ''' Shared wrappers give the tests access to W06RJE's checksum helpers.
        ''' </summary>
        Public Shared Function CheckFrame(ByVal Frame As String) As Boolean
            Return IsOkCRC(Frame)
        End Function

        Public Function Frame(ByVal Text As String) As String
            Return AddTailCRC(Text)
        End Function
    End Class

    ''' <summary>A connection as the tool makes it: port opened, protocol woken up.</summary>
    Private Function Connect() As Connection
        ' The form is given its configuration and its window handle before W06RJE is built on it.
        Dim Form As New CaToolForm()
        Form.m_Config = m_Fixture.Config
        Form.CreateControl()
        Dim Handle As IntPtr = Form.Handle
        Dim Conn As New Connection(Form)
        ' The port opens at 9600 baud, and Open reports success as True.
        Assert.True(Conn.Open(m_Fixture.PortName, 9600))
        Conn.ActivateProtocol("01")
        ' Activation finishes asynchronously. The loop polls every 10 ms, and DoEvents lets the
        ' form's queued messages run meanwhile.
        While Conn.IsActivating
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        End While
        Return Conn
    End Function

    Private Shared Sub Disconnect(ByVal Conn As Connection)
        ' Close(True) ends the link before the form is disposed.
        Conn.Close(True)
        Conn.Form.Dispose()
    End Sub

    <Fact>
    Public Sub Frames_CarryTheirXorChecksumBeforeEtx()
        ' A form that was never shown is enough for building and checking frames.
        Dim Conn As New Connection(New CaToolForm() With {.m_Config = m_Fixture.Config})
        ' STX 0 1 1 V ... : the XOR of every character from STX on, as two hex digits.
        Dim Frame As String = Conn.Frame(Chr(2) & "011VERSION?")
        ' The two checksum digits go before ETX, Chr(3), and the frame opens with STX, Chr(2).
        Assert.Equal(Chr(2) & "011VERSION?" & "57" & Chr(3), Frame)
        ' The frame is checked without its trailing ETX.
        Dim Received As String = Frame.Substring(0, Frame.Length - 1)
        Assert.True(Connection.CheckFrame(Received))
        ' One changed character fails the check, and so does a frame without STX.
        Assert.False(Connection.CheckFrame(Received.Replace("VERSION", "VERSIOM")))
        Assert.False(Connection.CheckFrame("011VERSION?57"))
        Conn.Form.Dispose()
    End Sub

    <Fact>
    Public Sub Query_IsAnsweredAndItsFieldsParsed()
        Dim Conn As Connection = Connect()
        Assert.True(Conn.TxAndWaitOk("VERSION?"))
        ' Fields are numbered from 1, and a field past the last one reads as "".
        Assert.Equal("2.01", Conn.GetAnswer(1))
        Assert.Equal("01.06.06", Conn.GetAnswer(2))
        Assert.Equal("", Conn.GetAnswer(7))
        Disconnect(Conn)
    End Sub

    <Fact>
    Public Sub Nak_MakesTheToolSendTheFrameAgain()
        Dim Conn As Connection = Connect()
        ' "nak" makes the instrument refuse the next frame, and TxAndWaitOk still succeeds once
        ' the frame is sent again.
        m_Fixture.Command("nak")
        Assert.True(Conn.TxAndWaitOk("HWINFO?"))
        Assert.Equal("1", Conn.GetAnswer(1))
        Disconnect(Conn)
    End Sub

    <Fact>
    Public Sub ErrorCode_FailsTheRequestAndIsDescribedByTheConfiguration()
        Dim Conn As Connection = Connect()
        ' Range 3 is answered with error code 80, whose text comes from the configuration, while
        ' range 1 succeeds.
        Assert.False(Conn.TxAndWaitOk("RANGE?", "3"))
        Assert.Equal("80", Conn.LastErrorCode)
        Assert.Equal("No such range", m_Fixture.Config.GetErrorCodeDescription(Conn.LastErrorCode))
        Assert.True(Conn.TxAndWaitOk("RANGE?", "1"))
        Disconnect(Conn)
    End Sub

    <Fact>
    Public Sub Calibration_WithZeroAndOnePoint_GivesTheWeightOfALoad()
        Dim Conn As Connection = Connect()
        ' load sets the weight the instrument simulates before each calibration step.
        m_Fixture.Command("load 0")
        Assert.True(Conn.TxAndWaitOk("CALINIT"))
        Assert.True(Conn.TxAndWaitOk("CALZERO"))
        m_Fixture.Command("load 1000")
        Assert.True(Conn.TxAndWaitOk("CALLOAD", "1", "1000"))
        Assert.True(Conn.TxAndWaitOk("CALEND"))
        Assert.True(Conn.TxAndWaitOk("CALPOINT?", "1"))
        Assert.Equal("1000", Conn.GetAnswer(1))
        m_Fixture.Command("load 400")
        Assert.True(Conn.TxAndWaitOk("WEIGHT?"))
        ' WEIGHT? gives the weight in field 2, and a load of 400 must read within one count of it.
        Assert.InRange(CInt(Conn.GetAnswer(2)), 399, 401)
        ' A point that does not rise above the one before is refused.
        Assert.True(Conn.TxAndWaitOk("CALINIT"))
        Assert.True(Conn.TxAndWaitOk("CALZERO"))
        m_Fixture.Command("load 0")
        Assert.False(Conn.TxAndWaitOk("CALLOAD", "1", "1000"))
        ' Error 10 refuses the point, and CALCANC cancels the unfinished calibration so later
        ' tests start clean.
        Assert.Equal("10", Conn.LastErrorCode)
        Assert.True(Conn.TxAndWaitOk("CALCANC"))
        Disconnect(Conn)
    End Sub

    <Fact>
    Public Sub Preferences_SurviveTheirXmlFile()
        ' XmlSerializer writes and reads the preferences in memory.
        Dim Prefs As New Preferences With {.LanguageCode = "FRA", .SerialPortName = "/dev/ttyUSB70", .PlatformSelectedIndex = 2, .BaudRate = 19200, .LocX = 10, .LocY = 20}
        Prefs.InstrumentAddressSelectedIndex = "4"
        Dim Serializer As New XmlSerializer(GetType(Preferences))
        Dim Writer As New StringWriter()
        Serializer.Serialize(Writer, Prefs)
        Dim Back As Preferences = CType(Serializer.Deserialize(New StringReader(Writer.ToString())), Preferences)
        Assert.Equal("FRA", Back.LanguageCode)
        Assert.Equal("/dev/ttyUSB70", Back.SerialPortName)
        Assert.Equal(2, Back.PlatformSelectedIndex)
        Assert.Equal(19200, Back.BaudRate)
        Assert.Equal("4", Back.InstrumentAddressSelectedIndex)
    End Sub

    <Fact>
    Public Sub SetupData_ExportedAndImported_IsTheSame()
        Dim Setup As New SetupData()
        Setup.PlatformCount = 2
        Setup.ChannelCount(1) = 4
        Setup.RangeCount(1) = 2
        Setup.Range(1, 1) = 6000
        Setup.Div(1, 1) = 2
        Setup.CalPointSampleWeight(1, 1) = 1000
        Setup.CalPointAdcValue(1, 1) = 52000
        Setup.EqualizCoeff(1, 3) = "1.01000"
        Dim FileName As String = Path.Combine(Path.GetTempPath(), "caltool_" & Guid.NewGuid().ToString("N") & ".xml")
        Setup.Serialize(FileName)
        Dim Back As New SetupData()
        Assert.True(Back.Deserialize(FileName))
        ' The = and <> operators compare the content, so changing one Div makes the two setups
        ' differ.
        Assert.True(Back = Setup)
        Assert.Equal(52000, Back.CalPointAdcValue(1, 1))
        Back.Div(1, 1) = 5
        Assert.True(Back <> Setup)
        ' A missing file makes Deserialize return False.
        Assert.False(New SetupData().Deserialize(FileName & ".missing"))
        File.Delete(FileName)
    End Sub

    ''' <summary>
    ''' More decimals scale up each calibration weight above the zero band, the last point too.
    ''' </summary>
    <Fact>
    Public Sub SetupData_MoreDecimalsRescaleTheCalibrationWeights()
        Dim Setup As New SetupData()
        Setup.PlatformCount = 1
        Setup.DecimalCount(0) = 1
        Setup.CalPointSampleWeight(0, 1) = 50
        ' True rescales the stored weights. Going from 1 to 3 decimals multiplies by 100, so 50
        ' becomes 5000.
        Setup.DecimalCount(0, True) = 3
        Assert.Equal(5000, Setup.CalPointSampleWeight(0, 1))
    End Sub

    <Fact>
    Public Sub FilterManager_NamesThePresetOrAddsCustom()
        Dim Filters As New FilterManager(Path.Combine(InstrumentFixture.Folder, "_FilterCnf.xct"))
        Filters.SetGroupId(1)
        ' The parameters 50, 8, 4, 1 match the MEDIUM preset for group 1.
        Assert.Equal("MEDIUM", Filters.FilterFindNameByParamsOrAddCustom(50, 8, 4, 1))
        Assert.Equal({"FAST", "MEDIUM", "SLOW", "VERY SLOW"}, Filters(4))
        Assert.Equal("CUSTOM", Filters.FilterFindNameByParamsOrAddCustom(7, 6, 5, 4))
        Filters.SetChannelCount(16)
        Assert.Equal({"FAST", "MEDIUM", "CUSTOM"}, Filters(16))
        ' For 16 channels index 2 is the custom entry, whose rate 7 and pit size 4 are the first
        ' and fourth arguments. Index 1 is MEDIUM with window 8, its second argument.
        Assert.Equal(7, Filters.Rate(2))
        Assert.Equal(4, Filters.PitSize(2))
        Assert.Equal(8, Filters.WinSize(1))
        ' Removing the custom entry leaves only the presets.
        Filters.FilterCustomRemove()
        Assert.Equal({"FAST", "MEDIUM"}, Filters(16))
    End Sub

    <Fact>
    Public Sub Stability_KeepsTheLowestSampleOfItsWindow()
        ' 30 is the span the window's samples may cover and still count as stable.
        Dim Samples As New Stability(0, 30)
        For Each Value As Integer In {100, 130, 110, 135}
            Samples.AddSample(Value)
        Next
        ' 100 to 135 spans more than 30 points, so the window starts again and is not stable yet.
        Assert.False(Samples.IsStable())
        Samples.AddSample(140)
        ' After the restart, 140 stays within 30 of the window's samples, so it counts as stable.
        Assert.True(Samples.IsStable())
    End Sub

End Class
