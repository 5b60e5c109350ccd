Imports Dallaza.Communication
Imports Dallaza.Instruments
Imports StandIn
Imports Xunit

''' <summary>
''' The 007 commands that BelmeTix sends for an instrument's memory (setup, archives, records, print
''' formats, headings, setup mode), through SerialPort on the socket medium, against the stand-in
''' instrument started as InstrumentsTests starts it.
''' </summary>
Public Class BelmeTixInstrumentTests

    ''' <summary>
    ''' A bare IRecord for the record commands to fill or send. Save always returns True, so only
    ''' Value and Index matter here.
    ''' </summary>
    Private Class TestRecord
        Implements IRecord
        Public Property Value As String = "" Implements IRecord.Value
        Public Property Index As Integer Implements IRecord.Index
        Public Function Save() As Boolean Implements IRecord.Save
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A bare IPrintRow: VectorNumber picks the print format, Index the row within it, and Value
    ''' carries the row's integer both ways.
    ''' </summary>
    Private Class TestRow
        Implements IPrintRow
        Public Property Index As Integer Implements IPrintRow.Index
        Public Property Value As Integer Implements IPrintRow.Value
        Public Property VectorNumber As Integer Implements IPrintRow.VectorNumber
    End Class

    ''' <summary>
    ''' Hands the command to InstrumentsTests.Run and returns it with its type intact, so callers
    ''' can read Response, Length, IsOiml and similar straight off the result.
    ''' </summary>
    Private Shared Function Run(Of T As CommCommand)(ByVal cmd As T) As T
        Return InstrumentsTests.Run(cmd)
    End Function

    ''' <summary>
    ''' The setup's S2 lines as BelmeTix reads them: the flash area and, with ram, the RAM interval
    ''' of the stand-in's driver file (addresses 256 to 319).
    ''' </summary>
    Private Shared Function ReadSetup(ByVal port As SerialPort, ByVal ram As Boolean) As String()
        ' Nothing asks for the flash frames only; with ram, the one interval 256 to 319 is added.
        Dim intervals As CommCommandReadSetup.RAMINTERVAL() = Nothing
        If ram Then intervals = {New CommCommandReadSetup.RAMINTERVAL With {.FromAdd = 256, .ToAdd = 319}}
        Dim cmd As New CommCommandReadSetup(port, intervals) With {.Dont_TryBaud = True}
        cmd.Start()
        ' Any error number other than 0 fails here, so every caller gets a usable response.
        Assert.Equal(0, cmd.LastException.Number)
        ' The response ends with a CRLF, and RemoveEmptyEntries drops the empty piece after it, so
        ' the array holds only frames: 10 when the RAM is included.
        Return cmd.Response.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Function WriteSetup(ByVal port As SerialPort, ByVal ParamArray lines As String()) As Integer
        ' This is the same CRLF-separated shape that ReadSetup splits, so lines just read can be
        ' written back unchanged.
        Dim cmd As New CommCommandWriteSetup(port, String.Join(vbCrLf, lines) & vbCrLf)
        cmd.Start()
        ' Returns the error number instead of asserting, so tests can expect failures such as 6.
        Return cmd.LastException.Number
    End Function

    ''' <summary>
    ''' The S2 line with its data changed from byte offset on, and its checksum made anew.
    ''' </summary>
    Private Shared Function Patch(ByVal line As String, ByVal offset As Integer, ByVal hexData As String) As String
        ' Strips "S2" and the last two hex characters (the old checksum), which leaves the count
        ' byte, the three-byte address and the data.
        Dim body As String = line.Substring(2, line.Length - 4)
        ' The count and address take 8 hex characters, so data byte 6 starts at character 20. The
        ' replacement keeps the same width, so the count byte stays right.
        body = body.Substring(0, 8 + 2 * offset) & hexData & body.Substring(8 + 2 * offset + hexData.Length)
        ' Hex of a checksum below 16 is a single digit, so it is padded: 7 becomes "07".
        Return "S2" & body & Hex(CheckSumMot.Calculate(body)).PadLeft(2, "0"c)
    End Function

    <Fact>
    Public Sub Setup_WrittenIsReadBackAndKeptWhenSaved()
        Dim inst As New Instrument
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        Assert.Equal(0, Run(New CommCommandGotoSetup(port)).LastException.Number)
        Dim lines As String() = ReadSetup(port, True)
        ' 8 flash frames of 32 bytes, then the RAM frames at their addresses after the flash; the
        ' defaults of the driver file: capacity 150.00, division 0.01, "kg", the bits, "OPERATOR 1".
        Assert.Equal(10, lines.Length)
        Assert.StartsWith("S224000000983A000001006B6781", lines(0))
        Assert.StartsWith("S2240001004F50455241544F522031", lines(8))
        ' The S2 count 0x24 is 36: 3 address bytes, 32 data bytes and 1 checksum byte. So offset
        ' 31 is the last data byte of the last RAM frame.
        lines(0) = Patch(lines(0), 6, "6C62")
        lines(9) = Patch(lines(9), 31, "07")
        Assert.Equal(0, WriteSetup(port, lines))
        ' Every frame, both the changed and the untouched ones, reads back exactly as written.
        Assert.Equal(lines, ReadSetup(port, True))
        ' SaveSetup comes before Reset, and the same frames must still be there after the reset
        ' and a new GotoSetup.
        Assert.Equal(0, Run(New CommCommandSaveSetup(port)).LastException.Number)
        Assert.Equal(0, Run(New CommCommandReset(port)).LastException.Number)
        Assert.Equal(0, Run(New CommCommandGotoSetup(port)).LastException.Number)
        Assert.Equal(lines, ReadSetup(port, True))
        port.Close()
    End Sub

    <Fact>
    Public Sub WriteSetup_EndsAtALineWithAWrongChecksum()
        Dim inst As New Instrument
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        Run(New CommCommandGotoSetup(port))
        Dim lines As String() = ReadSetup(port, False)
        Dim good As String = Patch(lines(0), 6, "6C62")
        ' Overwrites the first data byte (characters 10 and 11) with FF but keeps the old
        ' checksum.
        Dim bad As String = lines(1).Substring(0, 10) & "FF" & lines(1).Substring(12)
        ' The third line has a valid checksum, yet it must not land, because writing stops with
        ' error 6 at the second line.
        Assert.Equal(6, WriteSetup(port, good, bad, Patch(lines(2), 0, "FF")))
        Dim after As String() = ReadSetup(port, False)
        Assert.Equal({good, lines(1), lines(2)}, after.Take(3).ToArray())
        port.Close()
    End Sub

    <Fact>
    Public Sub SetupMode_PasswordOimlSetsAndClearWithoutSaving()
        Dim inst As New Instrument With {.SetupPassword = "1234"}
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        ' With SetupPassword set, entering with no password or with "0" gives 7, and the
        ' instrument stays out of setup mode.
        Assert.Equal(7, Run(New CommCommandGotoSetup(port)).LastException.Number)
        Assert.Equal(7, Run(New CommCommandGotoSetup(port, False, "0")).LastException.Number)
        ' Here 3 answers a command the current mode refuses: Vers before setup mode is entered,
        ' and GotoSetup once it already is.
        Assert.Equal(3, Run(New CommCommandVers(port)).LastException.Number)
        Assert.Equal(0, Run(New CommCommandGotoSetup(port, False, "1234")).LastException.Number)
        Assert.Equal(3, Run(New CommCommandGotoSetup(port, False, "1234")).LastException.Number)
        Assert.Equal(Instrument.Firmware, Run(New CommCommandVers(port)).Response)
        Dim oiml = Run(New CommCommandCheckOiml(port))
        Assert.Equal(0, oiml.LastException.Number)
        Assert.False(oiml.IsOiml)
        Assert.Equal(0, oiml.WriteAddress)
        ' The PutSets result is not checked; only GetSets must answer with a "SETS," line.
        Run(New CommCommandPutSets(port))
        Dim sets = Run(New CommCommandGetSets(port))
        Assert.Equal(0, sets.LastException.Number)
        Assert.StartsWith("SETS,", sets.Response)

        Dim first As String = ReadSetup(port, False)(0)
        ' The changed frame is written but never saved with SaveSetup.
        Assert.Equal(0, WriteSetup(port, Patch(first, 6, "6C62")))
        ' Clear leaves setup mode, since Vers gives 3 again. After re-entering with the password,
        ' the first frame is back to its value before the write.
        Assert.Equal(0, Run(New CommCommandClear(port)).LastException.Number)
        Assert.Equal(3, Run(New CommCommandVers(port)).LastException.Number)
        Run(New CommCommandGotoSetup(port, False, "1234"))
        Assert.Equal(first, ReadSetup(port, False)(0))
        port.Close()
    End Sub

    <Fact>
    Public Sub ArchivesStructure_FromTheDriverFileWithItsChecksum()
        Dim inst As New Instrument
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        Dim cmd As New CommCommandReadArchivesStructure(port)
        Dim found As Text.RegularExpressions.Match = Nothing
        ' CompileArchives hands the regex Match over; its Structure and Checksum groups are read
        ' below.
        AddHandler cmd.CompileArchives, Sub(e) found = e.Match
        cmd.Start(300)
        Assert.Equal(0, cmd.LastException.Number)
        Dim struct As String = found.Groups("Structure").Value
        ' The checksum is the sum of the structure's character codes mod 256. For example, a sum
        ' of 1000 gives 232, written "E8".
        Assert.Equal(struct.Sum(Function(c) AscW(c)) Mod 256, Convert.ToInt32(found.Groups("Checksum").Value, 16))
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(struct)
        ' The structure is XML: ANUM is 2, ARC1 is named Articles and ARC2 has NREC 20.
        Assert.Equal("2", doc.DocumentElement("ANUM").InnerText)
        Assert.Equal("Articles", doc.DocumentElement("ARC1")("NAME").InnerText)
        Assert.Equal("20", doc.DocumentElement("ARC2")("NREC").InnerText)
        port.Close()
    End Sub

    <Fact>
    Public Sub Records_WrittenAreReadBackAndFilled()
        Dim inst As New Instrument
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        ' Fields are separated by semicolons, so the comma inside "Apples, red" is part of one
        ' field.
        Dim written As New TestRecord With {.Index = 7, .Value = "12;Apples, red;1.50"}
        Assert.Equal(0, Run(New CommCommandWriteRecord(port) With {.Record = written, .IndexArchive = 1}).LastException.Number)
        Dim read As New TestRecord With {.Index = 7}
        Assert.Equal(0, Run(New CommCommandReadRecord(port) With {.Record = read, .IndexArchive = 1}).LastException.Number)
        Assert.Equal(written.Value, read.Value)
        Dim filled = Run(New CommCommandFrec(port, 1, 0, 16))
        Assert.Equal(0, filled.LastException.Number)
        ' Frec marks record 7, just written, as filled, and record 6 as not filled.
        Assert.True(filled.IsRecordFilled(7))
        Assert.False(filled.IsRecordFilled(6))
        Dim empty As New TestRecord With {.Index = 8}
        Run(New CommCommandReadRecord(port) With {.Record = empty, .IndexArchive = 1})
        ' A record never written reads as "NULL".
        Assert.Equal("NULL", empty.Value)
        Assert.Equal(2, Run(New CommCommandReadRecord(port) With {.Record = New TestRecord, .IndexArchive = 9}).LastException.Number)
        Assert.Equal(2, Run(New CommCommandReadRecord(port) With {.Record = New TestRecord With {.Index = 100}, .IndexArchive = 1}).LastException.Number)
        port.Close()
    End Sub

    <Fact>
    Public Sub PrintFormat_GetMotGivesBackWhatSetMotWrote()
        Dim inst As New Instrument With {.FormatPassword = 42}
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        ' Outside setup mode, SetFormat gives 3.
        Assert.Equal(3, Run(New CommCommandSetFormat(port, 3)).LastException.Number)
        Run(New CommCommandGotoSetup(port))
        Assert.Equal(0, Run(New CommCommandSetFormat(port, CommCommandSetFormat.onOff.ON)).LastException.Number)
        ' Even with the switch ON, selecting format 3 gives 7 until FormatPassword 42 is unlocked;
        ' 41 is refused with 7.
        Assert.Equal(7, Run(New CommCommandSetFormat(port, 3)).LastException.Number)
        Assert.Equal(7, Run(New CommCommandUnlockPassword(port, 41)).LastException.Number)
        Assert.Equal(0, Run(New CommCommandUnlockPassword(port, 42)).LastException.Number)
        ' Format 101 is out of range and gives 2; format 3 is accepted once unlocked.
        Assert.Equal(2, Run(New CommCommandSetFormat(port, 101)).LastException.Number)
        Assert.Equal(0, Run(New CommCommandSetFormat(port, 3)).LastException.Number)
        ' The rows A, B, CR, LF and the end row 300, low byte first.
        Dim rows As String = "410042000D000A002C01"
        ' Stream is hex and Address counts bytes: the first 16 characters are 8 bytes at 0, and
        ' the last 4 characters, "2C01", go at 8.
        Assert.Equal(0, Run(New CommCommandSetMot(port, False) With {.Address = 0, .Stream = rows.Substring(0, 16)}).LastException.Number)
        Assert.Equal(0, Run(New CommCommandSetMot(port, False) With {.Address = 8, .Stream = rows.Substring(16)}).LastException.Number)
        Assert.Equal(0, Run(New CommCommandSetMot(port, True)).LastException.Number)
        ' Length 10 is bytes: 20 hex characters make five two-byte rows.
        Assert.Equal(10, Run(New CommCommandGetMot(port, True)).Length)
        Assert.Equal(rows, Run(New CommCommandGetMot(port, False, 10, 0)).Stream)
        ' Asking for 16 bytes when only 10 are stored gives 2.
        Assert.Equal(2, Run(New CommCommandGetMot(port, False, 16, 0)).LastException.Number)
        port.Close()
    End Sub

    <Fact>
    Public Sub PrintRows_ReadBlockGivesBackWriteBlock()
        Dim inst As New Instrument
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        Dim row As New TestRow With {.VectorNumber = 2, .Index = 5, .Value = &H1234}
        ' Writes value 0x1234 to row 5 of vector 2.
        Assert.Equal(0, Run(New CommCommandWriteBlock(port, 300) With {.Block = row}).LastException.Number)
        Dim back As New TestRow With {.VectorNumber = 2, .Index = 5}
        Assert.Equal(0, Run(New CommCommandReadBlock(port) With {.Block = back}).LastException.Number)
        Assert.Equal(&H1234, back.Value)
        Dim unwritten As New TestRow With {.VectorNumber = 2, .Index = 6}
        Run(New CommCommandReadBlock(port) With {.Block = unwritten})
        ' An unwritten row of the same vector reads as 300, the end row.
        Assert.Equal(300, unwritten.Value)
        ' Vector 101 gives 2, the same bound that SetFormat shows.
        Assert.Equal(2, Run(New CommCommandReadBlock(port) With {.Block = New TestRow With {.VectorNumber = 101}}).LastException.Number)
        port.Close()
    End Sub

    <Fact>
    Public Sub Headers_GetGivesBackSet()
        Dim inst As New Instrument
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        Run(New CommCommandGotoSetup(port))
        Assert.Equal(0, Run(New CommCommandHeadersSetEnabling(port) With {.Enabling = 2, .Count = 3}).LastException.Number)
        Dim enabling = Run(New CommCommandHeadersGetEnabling(port))
        ' Enabling and count come back as set: 2 and 3.
        Assert.Equal({2, 3}, {enabling.Enabling, enabling.Count})
        ' A heading line may hold control characters, as Header.FilterText makes them.
        Dim text As String = ("SHOP" & vbCr & "TOTAL").PadRight(24)
        Assert.Equal(0, Run(New CommCommandHeadersSetHeader(port) With {.Number = 1, .Font = 1, .Text = text}).LastException.Number)
        Dim heading = Run(New CommCommandHeadersGetHeader(port) With {.Number = 1})
        Assert.Equal(0, heading.LastException.Number)
        Assert.Equal(1, heading.Font)
        ' The text comes back with one CR appended after the 24 characters sent.
        Assert.Equal(text & vbCr, heading.Text)
        port.Close()
    End Sub

End Class
