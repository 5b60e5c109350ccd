Imports System.IO
Imports BelmeTix
Imports Dallaza.Communication
Imports Dallaza.Instruments
Imports StandIn
Imports Xunit

''' <summary>
''' BelmeTix's jobs that talk to the instrument, through 002's own classes (Setup, Table, PrintVector,
''' Header) against the stand-in instrument, on a database made from 002's schema (SQL/BelmeTix.sql)
''' and named in Configuration.xml beside the program, holding one scale of the stand-in's model.
''' </summary>
Public Class BelmeTixInstrumentJobsTests
    Implements IDisposable

    Private Const Relf As String = "0100010203STANDIN EN001100111111"
    Private ReadOnly mDatabase As String = Path.Combine(Path.GetTempPath(), "belmetix_jobs_" & Guid.NewGuid().ToString("N") & ".mdb")
    Private ReadOnly mInstrument As New Instrument
    Private ReadOnly mPort As SerialPort

    Public Sub New()
        Dim dm As DataManager = BelmeTixDatabaseTests.CreateDatabase(mDatabase)
        dm.ExecuteCommand("INSERT INTO CUSTOMERS (CST_NAME) VALUES ('Shop')")
        dm.ExecuteCommand("INSERT INTO SCALES (ID_CST, SCL_SN, SCL_VERSION, SCL_INSLANGUAGE, SCL_INSLANGUAGEDESC) VALUES (1, 'Counter', '" & Relf & "', 1252, 'STANDIN')")
        dm.Close()
        Dim cfg As New Dallaza.Configuration With {.DatabasePath = mDatabase}
        cfg.SerializeConfiguration()
        mPort = InstrumentsTests.Connect(mInstrument)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mPort.Close()
        If DataManager.DM IsNot Nothing Then DataManager.DM.Close()
        File.Delete(Path.Combine(Application.StartupPath, "Configuration.xml"))
        File.Delete(mDatabase)
    End Sub

    ''' <summary>
    ''' As FSetup's Get: the flash area first, then, with the driver's elements loaded, the setup
    ''' with its RAM intervals.
    ''' </summary>
    Private Function ReadSetup() As Setup
        Dim su As New Setup(New Scale(1))
        For i As Integer = 1 To 2
            Assert.True(su.Read(mPort))
            Assert.True(su.LoadElement())
        Next
        Return su
    End Function

    ''' <summary>
    ''' FSetup's Get, an edit and Send: the setup written back (flash and RAM) is what the instrument
    ''' then holds, and a Get gives the changed values.
    ''' </summary>
    <Fact>
    Public Sub Setup_ReadChangedAndSentBackIsTheInstrumentsMemory()
        InstrumentsTests.Run(New CommCommandGotoSetup(mPort))
        Dim su As Setup = ReadSetup()
        Dim capacity As SetupElement = su.Elements.Cast(Of SetupElement).First(Function(e) e.Name = "Capacity")
        Dim shop As SetupElement = su.Elements.Cast(Of SetupElement).First(Function(e) e.Name = "Shop name")
        Dim op As SetupElement = su.Elements.Cast(Of SetupElement).First(Function(e) e.Name = "Operator")
        Assert.Equal("150.00", capacity.Value)
        capacity.Value = "200.00"
        shop.Value = "MARKET"
        op.Value = "ANNA"
        Assert.True(su.SaveElement(True))
        Assert.True(su.Write(mPort))
        Dim back As Setup = ReadSetup()
        Assert.Equal(su.Value, back.Value)
        Assert.Equal({"200.00", "MARKET", "ANNA"}, {"Capacity", "Shop name", "Operator"}.Select(Function(n) back.Elements.Cast(Of SetupElement).First(Function(e) e.Name = n).Value.TrimEnd(ChrW(0))).ToArray())
        ' A value typed without decimals gets them all.
        capacity.Value = "12"
        Assert.True(su.SaveElement(True))
        Assert.True(su.Write(mPort))
        Assert.Equal("12.00", ReadSetup().Elements.Cast(Of SetupElement).First(Function(e) e.Name = "Capacity").Value)
    End Sub

    ''' <summary>
    ''' FSetup's Import of an XML file: a parameter whose name has parentheses is found under the
    ''' node name that Export gives it, and its value is taken.
    ''' </summary>
    <Fact>
    Public Sub Setup_ImportedFromXmlFindsItsParameters()
        InstrumentsTests.Run(New CommCommandGotoSetup(mPort))
        Dim su As Setup = ReadSetup()
        Dim capacity As SetupElement = su.Elements.Cast(Of SetupElement).First(Function(e) e.Name = "Capacity")
        capacity.Name = "Capacity (max)"
        Dim exported As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(exported, "<SETUP><Capacity_OBmaxCB>200.00</Capacity_OBmaxCB></SETUP>")
        Try
            Assert.True(su.Import(exported))
            Assert.True(su.LoadElement())
            Assert.Equal("200.00", su.Elements.Cast(Of SetupElement).First(Function(e) e.Name.StartsWith("Capacity")).Value)
        Finally
            File.Delete(exported)
        End Try
    End Sub

    ''' <summary>
    ''' FDatabase's send and receive of a table: the records sent are read back at their indexes,
    ''' and the indexes never written come back empty.
    ''' </summary>
    <Fact>
    Public Sub Table_SentIsReceivedBack()
        Dim dm As New DataManager(mDatabase)
        dm.ExecuteCommand("INSERT INTO ARCHIVES (ID_SCL, ARC_NAME, ARC_INDEX, ARC_NREC, ARC_RECSIZE, ARC_DEC) VALUES (1, 'Operators', 2, 20, 20, 0)")
        dm.ExecuteCommand("INSERT INTO FIELDS (ID_ARC, FLD_NAME, FLD_TYPE, FLD_SIZE, FLD_DEC, FLD_FKEY, FLD_NUM, FLD_VALUES, FLD_RW) VALUES (1, 'Number', 'I', 2, 0, -1, 0, 'NULL', 'RW')")
        dm.ExecuteCommand("INSERT INTO FIELDS (ID_ARC, FLD_NAME, FLD_TYPE, FLD_SIZE, FLD_DEC, FLD_FKEY, FLD_NUM, FLD_VALUES, FLD_RW) VALUES (1, 'Name', 'C', 16, 0, -1, 0, 'NULL', 'RW')")
        dm.ExecuteCommand("INSERT INTO DATABASES (ID_SCL, DAT_NAME) VALUES (1, 'Shop')")
        dm.Close()
        Dim sent As Table = (New Tables(1, 1))(0)
        sent.Records(3).Value = "7;ANNA;"
        sent.Records(4).Value = "8;BEN;"
        Assert.True(sent.Write(mPort))
        Dim received As Table = (New Tables(1, 1))(0)
        Assert.True(received.Read(mPort))
        Assert.Equal({"NULL", "7;ANNA;", "8;BEN;", "NULL"}, Enumerable.Range(2, 4).Select(Function(i) received.Records(i).Value).ToArray())
    End Sub

    Private Function TicketFormat() As PrintVector
        Dim pv As New PrintVector With {.Scale = New Scale(1), .Name = "Ticket", .Number = 3, .Printer = "STANDIN"}
        pv.SetRows("TOTAL 12.50@[13]" & vbLf)
        Return pv
    End Function

    ''' <summary>
    ''' PrintVector's transmit of a format, in setup mode, as the instrument's MOT stream: each row
    ''' low byte first, and the end row 300 after the last.
    ''' </summary>
    <Fact>
    Public Sub PrintFormat_TransmittedAsItsMotStream()
        InstrumentsTests.Run(New CommCommandGotoSetup(mPort))
        Dim show As Boolean
        Assert.True(TicketFormat().Write(mPort, 3, False, False, show, 0))
        InstrumentsTests.Run(New CommCommandSetFormat(mPort, 3))
        Dim length As Integer = InstrumentsTests.Run(New CommCommandGetMot(mPort, True)).Length
        Dim stream As String = InstrumentsTests.Run(New CommCommandGetMot(mPort, False, length, 0)).Stream
        Assert.Equal("54004F00540041004C00200031003200" & "2E00350030000D000A002C01", stream)
    End Sub

    ''' <summary>
    ''' A print format transmitted and received back (FRxTxAll's jobs) has the rows sent, also those
    ''' past the last full line of 16 bytes.
    ''' </summary>
    <Fact>
    Public Sub PrintFormat_TransmittedIsReceivedBack()
        InstrumentsTests.Run(New CommCommandGotoSetup(mPort))
        Dim sent As PrintVector = TicketFormat()
        Dim show, noFormat As Boolean
        Assert.True(sent.Write(mPort, 3, False, False, show, 0))
        Dim received As New PrintVector With {.Scale = New Scale(1), .Name = "Ticket"}
        Assert.True(received.Read(mPort, 3, "STANDIN", False, False, noFormat, show, 0))
        Assert.False(noFormat)
        Assert.Equal(sent.PrintRows.Cast(Of PrintRow).Select(Function(r) r.Value), received.PrintRows.Cast(Of PrintRow).Select(Function(r) r.Value))
    End Sub

    ''' <summary>
    ''' The preview of a format holding a print variable of the driver (PRINTMACROS), as UData's
    ''' FilterMacro expands it, drawn by the printer definition with its font.
    ''' </summary>
    <Fact>
    Public Sub PrintFormat_WithAPrintVariableIsPreviewed()
        Dim sc As New Scale(1)
        sc.LoadMacros()
        Dim found As Boolean
        Dim text As String = "ARTICLE " & sc.MacroPreview(600, 2, vbCrLf, found) & vbCrLf
        Assert.True(found)
        Assert.Equal("ARTICLE APPLES" & vbCrLf, text)
        Dim p As New Printer("STANDIN")
        p.ParseBlocks(p.FilterCommands(text))
        Using bmp As New Bitmap(p.PrintoutSize.Width, p.PrintoutSize.Height), g As Graphics = Graphics.FromImage(bmp)
            p.Preview(g)
            Assert.Contains(Enumerable.Range(0, bmp.Width * bmp.Height), Function(i) bmp.GetPixel(i Mod bmp.Width, i \ bmp.Width).R < 128)
        End Using
    End Sub

    ''' <summary>
    ''' A Basic app, vector BASIC_VECTOR, transmitted as FRxTxAll does and received back, has the
    ''' text sent.
    ''' </summary>
    <Fact>
    Public Sub BasicApp_TransmittedIsReceivedBack()
        InstrumentsTests.Run(New CommCommandGotoSetup(mPort))
        Dim sent As New Basic With {.Scale = New Scale(1), .Name = "App", .Number = PrintVector.BASIC_VECTOR, .Term = "LF", .Printer = "GENERIC STANDARD ASCII", .Raw = True}
        sent.SetRows("PRINT ""HELLO""" & vbLf & "END")
        Dim show, noFormat As Boolean
        Assert.True(sent.Write(mPort, PrintVector.BASIC_VECTOR, False, False, show, 0))
        Dim received As New Basic With {.Scale = New Scale(1), .Name = "App", .Printer = sent.Printer, .Raw = True}
        Assert.True(received.Read(mPort, PrintVector.BASIC_VECTOR, sent.Printer, False, False, noFormat, show, 0))
        Assert.Equal(sent.Data, received.Data)
    End Sub

    ''' <summary>
    ''' FHeader's send and get, outside setup mode as well: the enabling, the count and the four lines, control
    ''' characters written as @[n], come back as sent.
    ''' </summary>
    <Fact>
    Public Sub Header_SentIsGotBack()
        Dim sent As New Header With {.Number = 2, .Enabled = Header.HeaderEnabling.EnableAllTotalization}
        sent(1).Text = "MARKET@[13]"
        sent(1).Font = "1"
        sent(2).Text = "MAIN ROAD 1"
        Assert.True(sent.Write(mPort, "STANDIN"))
        Dim got As New Header
        Assert.True(got.Read(mPort))
        Assert.Equal({2, Header.HeaderEnabling.EnableAllTotalization}, {got.Number, CInt(got.Enabled)})
        Assert.Equal({"MARKET@[13]", "MAIN ROAD 1", ""}, {got(1).Text.TrimEnd(), got(2).Text.TrimEnd(), got(3).Text.TrimEnd()})
        Assert.Equal(sent(1).Font, got(1).Font)
    End Sub

End Class
