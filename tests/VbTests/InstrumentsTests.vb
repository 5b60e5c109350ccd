Imports Dallaza.Communication
Imports Dallaza.Instruments
Imports StandIn
Imports Xunit

''' <summary>
''' 007's commands through SerialPort on the socket medium, against the stand-in instrument of
''' stubs/instrument listening on a free loopback port.
''' </summary>
Public Class InstrumentsTests

    ''' <summary>
    ''' Listen(0) lets the instrument take a free loopback port and returns it.
    ''' </summary>
    Friend Shared Function Connect(ByVal inst As Instrument) As SerialPort
        Dim rs As New Rs232 With {.CommunicationMedia = Rs232.ComMedia.Com_Socket, .Port = 0,
            .IPAddress = "127.0.0.1", .TCPPort = inst.Listen(0)}
        Return New SerialPort(rs)
    End Function

    ''' <summary>
    ''' Run polls Done every 10 ms with no limit, so a command that never finishes hangs the test.
    ''' The type parameter hands back the caller's own command type.
    ''' </summary>
    Friend Shared Function Run(Of T As CommCommand)(ByVal cmd As T) As T
        cmd.Start()
        Do Until cmd.Done
            Threading.Thread.Sleep(10)
        Loop
        Return cmd
    End Function

    <Fact>
    Public Sub ReadWeight_GivesValueUnitDecimalsAndStability()
        Dim inst As New Instrument
        Dim port As SerialPort = Connect(inst)
        ' inst.Command sets the instrument's state directly, outside the serial exchange.
        inst.Command("w 12.5")
        Dim cmd = Run(New CommCommandReadWeight(port))
        Assert.Equal(0, cmd.LastException.Number)
        Assert.Equal("12.50 kg", cmd.Weight.ToString)
        Assert.Equal("12.50", cmd.Weight.ToString(False))
        Assert.Equal("kg", cmd.Weight.UM)
        Assert.Equal(2, cmd.Weight.NumDec)
        Assert.Equal(1, cmd.Weight.NumScale)
        Assert.True(cmd.Weight.Stable)
        ' With u the reading reports Stable False, while the value still parses.
        inst.Command("w -3.25 u")
        cmd = Run(New CommCommandReadWeight(port))
        Assert.Equal("-3.25 kg", cmd.Weight.ToString)
        Assert.False(cmd.Weight.Stable)
        port.Close()
    End Sub

    <Fact>
    Public Sub Tare_ChangesTheNetAndIsRefusedWhileUnstable()
        Dim inst As New Instrument
        Dim port As SerialPort = Connect(inst)
        inst.Command("w 12.5")
        Assert.Equal(0, Run(New CommCommandTare(port)).LastException.Number)
        Assert.Equal("0.00 kg", Run(New CommCommandReadWeight(port)).Weight.ToString)
        inst.Command("w 20")
        ' A tare taken at 12.5 followed by a gross of 20 gives a net of 7.50.
        Assert.Equal("7.50 kg", Run(New CommCommandReadWeight(port)).Weight.ToString)
        inst.Command("u")
        ' "u" alone makes the weight unstable, so the tare is refused with 3. The old tare is
        ' kept, and the net stays 7.50.
        Assert.Equal(3, Run(New CommCommandTare(port)).LastException.Number)
        Assert.Equal("7.50 kg", Run(New CommCommandReadWeight(port)).Weight.ToString)
        port.Close()
    End Sub

    <Fact>
    Public Sub Zero_WithinItsRangeOnly()
        Dim inst As New Instrument
        Dim port As SerialPort = Connect(inst)
        inst.Command("w 1.2")
        Assert.Equal(0, Run(New CommCommandZero(port)).LastException.Number)
        Assert.Equal("0.00 kg", Run(New CommCommandReadWeight(port)).Weight.ToString)
        inst.Command("w 1.7")
        ' The zero taken at 1.2 is subtracted later: 1.7 reads 0.50, and 10 reads 8.80 after the
        ' refused zero.
        Assert.Equal("0.50 kg", Run(New CommCommandReadWeight(port)).Weight.ToString)
        inst.Command("w 10")
        ' Zeroing at 10 lies outside the accepted range, which ends somewhere above 1.2, so it
        ' fails with 3.
        Assert.Equal(3, Run(New CommCommandZero(port)).LastException.Number)
        Assert.Equal("8.80 kg", Run(New CommCommandReadWeight(port)).Weight.ToString)
        port.Close()
    End Sub

    <Fact>
    Public Sub VersionReleaseSerialNumberAndBaud()
        Dim inst As New Instrument
        Dim port As SerialPort = Connect(inst)
        Dim ver As New CommCommandVer(port)
        ' Start with a timeout returns once the command is done, so no polling is needed here.
        ver.Start(500)
        Assert.Equal(Instrument.Firmware & vbCrLf, ver.Response)
        Dim relf = Run(New CommCommandRelf(port))
        Assert.Equal(32, relf.Version.Length)
        ' Response equals Version, so the 32-character answer is taken whole.
        Assert.Equal(relf.Version, relf.Response)
        Assert.Equal("STANDIN ", relf.Version.Substring(10, 8))
        Assert.Equal(Instrument.SerialNumber, Run(New CommCommandSerialNumber(port)).SN)
        Assert.Equal(0, Run(New CommCommandSetHighBaudRate(port)).LastException.Number)
        ' The instrument's own baud shows that the command took effect.
        Assert.Equal(115200, inst.Baud)
        port.Close()
    End Sub

    <Fact>
    Public Sub AlibiPid_RisesPerWeighingAndCarriesTheTare()
        Dim inst As New Instrument
        Dim port As SerialPort = Connect(inst)
        inst.Command("w 12.5")
        Dim first = Run(New CommCommandAlibiPID(port))
        Assert.Equal(0, first.LastException.Number)
        ' Each accepted weighing raises the counter after the dash by one.
        Assert.Equal("00000-000001", first.PID)
        Assert.Equal("12.50 kg", first.GrossWeight.ToString)
        Run(New CommCommandTare(port))
        inst.Command("w 15")
        Dim second = Run(New CommCommandAlibiPID(port))
        Assert.Equal("00000-000002", second.PID)
        Assert.Equal("15.00", second.GrossWeight.ToString(False))
        ' The second weighing carries the tare set before it, 12.50, beside a gross of 15.00.
        Assert.Equal("12.50", second.TareWeight.ToString(False))
        inst.Command("w 0")
        ' At weight 0 the weighing is refused with 3.
        Assert.Equal(3, Run(New CommCommandAlibiPID(port)).LastException.Number)
        port.Close()
    End Sub

    <Fact>
    Public Sub WeighList_CountsRecordsReadsOneWithItsCrcAndFormats()
        Dim inst As New Instrument
        Dim port As SerialPort = Connect(inst)
        Assert.Equal(0, Run(New CommCommandEepromPresent(port)).LastException.Number)
        ' Before any weighing, EepromRecords ends with number 39 rather than a zero count.
        Assert.Equal(39, Run(New CommCommandEepromRecords(port)).LastException.Number)
        inst.Command("w 12.5")
        Run(New CommCommandTare(port))
        inst.Command("w 20")
        Run(New CommCommandAlibiPID(port))
        inst.Command("w 3")
        Run(New CommCommandAlibiPID(port))
        ' After the two weighings and this command, two records are counted.
        inst.Command("total")
        Dim recs = Run(New CommCommandEepromRecords(port))
        Assert.Equal(0, recs.LastException.Number)
        Assert.Equal(2, recs.NumRecords)

        ' A plain CommCommand with an empty name sends a raw request and matches up to the CRC
        ' line.
        Dim rec = Run(New CommCommand(port, "", "EERREC,001" & vbCrLf, 1000, CommCommand.CommPriority.Low, "CRC=(?<crc>[0-9A-F]{2})\r\n"))
        ' Dropping LF and splitting on CR gives one entry per line; entries 3, 5, 6 and 7 are
        ' scale, gross, tare and net.
        Dim lines As String() = rec.Response.Replace(vbLf, "").Split(vbCr)
        Assert.Equal({"SCALE 1", "GROSS 20.00 kg", "TARE 12.50 kg", "NET 7.50 kg"}, {lines(3), lines(5), lines(6), lines(7)})
        Dim crcAt As Integer = rec.Response.IndexOf("CRC=")
        ' The CRC is the sum of all character codes before "CRC=", mod 256, in two hex digits. For
        ' example, a sum of 1000 gives 232, written E8.
        Dim sum As Integer = rec.Response.Substring(0, crcAt).Sum(Function(c) AscW(c)) Mod 256
        Assert.Equal(sum, Convert.ToInt32(rec.Response.Substring(crcAt + 4, 2), 16))
        Dim closing = Run(New CommCommand(port, "", "EERREC,002" & vbCrLf, 1000, CommCommand.CommPriority.Low, "CRC=..\r\n"))
        Assert.Contains("SCALE 1*" & vbCrLf, closing.Response)
        ' Record 2 is the 3 kg weighing against the 12.50 tare, so its net is -9.50.
        Assert.Contains("NET -9.50 kg" & vbCrLf, closing.Response)
        ' A record number past the two stored ones fails with 31.
        Assert.Equal(31, Run(New CommCommand(port, "", "EERREC,003" & vbCrLf, 1000, CommCommand.CommPriority.Low, "CRC=..\r\n")).LastException.Number)

        Assert.Equal(0, Run(New CommCommandEepromFormat(port)).LastException.Number)
        ' After formatting, the count is back to the empty answer 39.
        Assert.Equal(39, Run(New CommCommandEepromRecords(port)).LastException.Number)
        port.Close()
    End Sub

    <Fact>
    Public Sub UnknownCommandsAreRefusedAndReadSetupEndsDone()
        Dim inst As New Instrument
        Dim port As SerialPort = Connect(inst)
        ' An unknown request is refused with 1.
        Assert.Equal(1, Run(New CommCommand(port, "", "XYZ" & vbCrLf, 1000, CommCommand.CommPriority.Low, "OK\r\n")).LastException.Number)
        Dim vers = Run(New CommCommandVers(port))
        Assert.Equal(3, vers.LastException.Number)
        Assert.Equal("", vers.Response)
        Dim setup As New CommCommandReadSetup(port, Nothing)
        setup.Dont_TryBaud = True
        setup.Start()
        Assert.True(setup.Done)
        Assert.Equal(3, setup.LastException.Number)
        Assert.Equal("", setup.Response)
        port.Close()
    End Sub

End Class
