Imports System.IO
Imports System.Reflection
Imports Dallaza.Communication
Imports Dallaza.Instruments
Imports StandIn
Imports WeighConsole
Imports Xunit

''' <summary>
''' 005_WeighConsole's own classes against the stand-in instrument (stubs/instrument) on a free
''' loopback port, through Rs232's socket medium as Port.xml sets it.
''' </summary>
Public Class WeighConsoleTests

    ''' <summary>The next reading that WeighManagement raises and that the test does not skip.</summary>
    Private Shared Function NextReading(ByVal readings As Concurrent.BlockingCollection(Of String), ByVal skip As String) As String
        ' Each take waits up to 10000 ms, and a timeout fails the test, so a silent event stream
        ' cannot hang it. The loop drops every reading equal to skip, so values the caller has
        ' already checked are passed over. In Visual Basic an empty string compares equal to
        ' Nothing, so with skip Nothing an empty reading is also dropped.
        Dim r As String = Nothing
        Do
            Assert.True(readings.TryTake(r, 10000), "no reading")
        Loop While r = skip
        Return r
    End Function

    <Fact>
    Public Sub WeighManagement_RaisesTheLiveWeightTheListRequestAndDashWhenTheScaleIsGone()
        ' The instrument and the port from InstrumentsTests.Connect are used together: commands
        ' sent to inst change what the port answers.
        Dim inst As New Instrument
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        inst.Command("w 12.5")
        Dim readings As New Concurrent.BlockingCollection(Of String)
        Dim wm As New WeighManagement(port)
        ' The handler adds " u" when stable is False, so one string holds both the response and
        ' its stability. For example, the unstable weight 20 arrives as "20.00 kg u".
        AddHandler wm.GotResponse, Sub(resp, stable) readings.Add(resp & If(stable, "", " u"))
        Assert.Equal("12.50 kg", NextReading(readings, Nothing))
        inst.Command("w 20 u")
        ' "12.50 kg" is skipped because WeighManagement keeps raising the live weight until it
        ' sees the instrument's change.
        Assert.Equal("20.00 kg u", NextReading(readings, "12.50 kg"))
        inst.Command("list")
        ' After the list command, the raised response starts with WEIGHLIST. Repeats of the last
        ' unstable weight are skipped first.
        Assert.StartsWith("WEIGHLIST", NextReading(readings, "20.00 kg u"))
        inst.Stop()
        port.Close()
        ' With the instrument stopped and the port closed, WeighManagement raises "-" as unstable,
        ' which the handler turns into "- u".
        Assert.Equal("- u", NextReading(readings, "20.00 kg u"))
        wm.Dispose()
    End Sub

    <Fact>
    Public Sub Scale_ZeroAndTareChangeTheWeightThatIsRead()
        Dim inst As New Instrument
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        Dim sc As New Scale
        inst.Command("w 1.5")
        ' MakeZero runs while the instrument reads 1.5, so that weight reads back as 0.00.
        sc.MakeZero(port)
        Assert.Equal("0.00 kg", sc.GetWeight(port))
        inst.Command("w 11.5")
        ' The zero taken at 1.5 is subtracted: 11.5 − 1.5 gives "10.00 kg".
        Assert.Equal("10.00 kg", sc.GetWeight(port))
        ' The tare is taken at the shown 10.00, so the same load reads 0.00 again.
        sc.MakeTare(port)
        Assert.Equal("0.00 kg", sc.GetWeight(port))
        inst.Command("u")
        ' The returned text is ignored; this call is made only to refresh Stable after the "u"
        ' command.
        sc.GetWeight(port)
        Assert.False(sc.Stable)
        inst.Stop()
        port.Close()
        ' Once the scale is gone, GetWeight gives "-" and Stable stays False.
        Assert.Equal("-", sc.GetWeight(port))
        Assert.False(sc.Stable)
    End Sub

    <Fact>
    Public Sub GlobalHotKeyListener_RegistersTheKeyAndRaisesHotKeyMatchOnItsMessage()
        Dim hk As New GlobalHotKeyListener(GlobalHotKeyListener.HotKeyModifierFlags.MOD_CONTROL, Keys.F9)
        Dim matched As Integer = 0
        AddHandler hk.HotKeyMatch, Sub() matched += 1
        ' WndProc is not public, so it is found and called by reflection with built messages, and
        ' no real key press is needed.
        Dim wndProc As MethodInfo = GetType(GlobalHotKeyListener).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)
        wndProc.Invoke(hk, {Message.Create(hk.Handle, GlobalHotKeyListener.WM_HOTKEY, IntPtr.Zero, IntPtr.Zero)})
        wndProc.Invoke(hk, {Message.Create(hk.Handle, &H100, IntPtr.Zero, IntPtr.Zero)})
        ' Only the WM_HOTKEY message raises HotKeyMatch; the other message does not, so the count
        ' is 1.
        Assert.Equal(1, matched)
        hk.Dispose()
    End Sub

    ''' <summary>
    ''' Footer names the terminator that is appended: none, CR, CRLF or TAB. SendUM keeps the unit.
    ''' For example, "CRLF" with True gives "12.50 kg" &amp; vbCrLf, and with False the " kg" part
    ''' is dropped.
    ''' </summary>
    <Theory>
    <InlineData("", False, "12.50")>
    <InlineData("", True, "12.50 kg")>
    <InlineData("CR", False, "12.50" & vbCr)>
    <InlineData("CRLF", True, "12.50 kg" & vbCrLf)>
    <InlineData("TAB", False, "12.50" & vbTab)>
    Public Sub HotKeyConfig_Convert_BuildsTheSentTextWithUnitAndTerminator(ByVal footer As String, ByVal unit As Boolean, ByVal expected As String)
        Dim cfg As New HotKeyConfig With {.Footer = footer, .SendUM = unit}
        Assert.Equal(expected, cfg.Convert("12.50 kg"))
    End Sub

    <Fact>
    Public Sub HotKeyConfig_SavedSettingsAreReadBackAndAMissingFileGivesTheDefaults()
        Dim name As String = "HotKeyConfigTest.xml"
        Dim cfg As New HotKeyConfig With {.Footer = "TAB", .SendUM = True, .Modifiers = 2, .vkey = 120, .IntervalTime = 1500, .AlibiPID = True, .Fields = "GG:G"}
        cfg.SerializeConfiguration(name)
        Dim back As HotKeyConfig = HotKeyConfig.DeSerializeConfiguration(name)
        ' All fields are compared as strings in one array, so a failure shows every value side by
        ' side.
        Assert.Equal({"TAB", "True", "2", "120", "1500", "True", "GG:G"}, {back.Footer, back.SendUM.ToString, back.Modifiers.ToString, back.vkey.ToString, back.IntervalTime.ToString, back.AlibiPID.ToString, back.Fields})
        ' The settings file is deleted from Application.StartupPath, which is where the bare name
        ' given to SerializeConfiguration resolves.
        File.Delete(Path.Combine(Application.StartupPath, name))
        ' With the file gone, DeSerializeConfiguration returns the default Fields pattern.
        Assert.Equal("S;G U;K;T U;P", HotKeyConfig.DeSerializeConfiguration(name).Fields)
    End Sub

    <Fact>
    Public Sub WeighManagement_AlibiRequest_GivesTheFieldsOfThePidRecord()
        Dim inst As New Instrument
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        inst.Command("w 12.5")
        ' The tare is set at 12.5 before WeighManagement exists, so the record asked for at 15
        ' carries both values.
        InstrumentsTests.Run(New CommCommandTare(port))
        inst.Command("w 15")
        Dim pids As New Concurrent.BlockingCollection(Of String)
        Dim wm As New WeighManagement(port)
        AddHandler wm.GotPID, Sub(resp) pids.Add(resp)
        wm.AlibiFields = "S;G U;K;T U;P/GG"
        ' Setting AskPID to True starts one request, and its answer comes back through GotPID.
        wm.AskPID = True
        Dim pid As String = Nothing
        Assert.True(pids.TryTake(pid, 10000))
        ' The pattern "S;G U;K;T U;P/GG" maps to the record: ";" and spaces are copied, P becomes
        ' the record number, and the doubled "GG" gives a literal "G".
        Assert.Equal("1;15.00 kg; T;12.50 kg;00000-000001/G", pid)
        inst.Command("w 0")
        wm.AskPID = True
        Assert.True(pids.TryTake(pid, 10000))
        ' At zero weight the request gives an empty string, not an error.
        Assert.Equal("", pid)
        wm.Dispose()
        port.Close()
    End Sub

    <Fact>
    Public Sub FAlibiFields_FormatPid_DoubledLettersAndOtherCharacters()
        ' The arguments map S=1, G=12.50, T=3.00, U=kg, K=PT and P=00001-000002. So "GU/TT:K P"
        ' gives 12.50, kg, "/", a literal T from "TT", ":", PT, a space, and the record number.
        Assert.Equal("12.50kg/T:PT 00001-000002", FAlibiFields.FormatPid("GU/TT:K P", "1", "12.50", "3.00", "kg", "PT", "00001-000002"))
        ' "GGGGT" is read in pairs first: two "GG" pairs give "GG", and the single T gives 3.00.
        Assert.Equal("GG3.00", FAlibiFields.FormatPid("GGGGT", "1", "12.50", "3.00", "kg", "PT", "x"))
    End Sub

    Private Shared Function Control(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        ' Find searches nested controls as well, and the first match is taken. If nothing is
        ' found, the empty array makes index 0 throw.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Get List as a user runs it, then Save List's .csv and .xls.</summary>
    <Fact>
    Public Sub FWeighList_ReadsTheListWithTotalsAndSavesCsvAndXls()
        Dim inst As New Instrument
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        ' The order is two weighings, a total, then a third weighing, which gives the grid's four
        ' rows.
        For Each c As String In {"w 20", "p", "w 30.5", "p", "total", "w 12.5", "p"}
            inst.Command(c)
        Next
        Dim wm As New WeighManagement(port)
        Dim dict As New Dallaza.Dictionary.Dictionary(Path.Combine(Application.StartupPath, "none.ini"), "English")
        Dim form As New FWeighList(dict, port, wm, False)
        form.Show()
        Control(Of Button)(form, "btnGet").PerformClick()
        Dim grid As DataGridView = Control(Of DataGridView)(form, "dgwWeighList")
        Dim t0 As DateTime = DateTime.Now
        ' DoEvents pumps messages so the form can fill the grid. The read counts as finished when
        ' rows exist and btnGet is enabled again. The wait fails after 30 seconds.
        Do Until grid.Rows.Count > 0 AndAlso Control(Of Button)(form, "btnGet").Enabled
            Application.DoEvents()
            Assert.True((DateTime.Now - t0).TotalSeconds < 30, "list not read")
        Loop
        ' Column 2 is blanked because it holds the date and time of each row, which differ between
        ' runs.
        Dim rows = grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join(";", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) If(c.ColumnIndex = 2, "", CStr(c.Value))))).ToArray()
        ' The TOTAL row sums the rows before it: 20.00 + 30.50 = 50.50. The weighing after the
        ' total is record 3.
        Assert.Equal({"1;1;;20.00;kg", "2;1;;30.50;kg", "TOTAL;;;50.50;kg", "3;1;;12.50;kg"}, rows)

        Dim csv As String = Path.Combine(Path.GetTempPath(), "WeighConsoleTests.csv")
        Dim save As MethodInfo = GetType(FWeighList).GetMethod("SaveCsv", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' SaveCsv is private, so reflection calls it with the target path.
        save.Invoke(form, {csv})
        Dim lines As String() = File.ReadAllLines(csv)
        ' TrimStart removes a byte-order mark if the file starts with one, so the header compares
        ' as plain text.
        Assert.Equal("""RECORD"";""SCALE"";""DATE TIME"";""NET"";""UM""", lines(0).TrimStart(ChrW(&HFEFF)))
        Assert.Equal("TOTAL;;" & grid.Rows(2).Cells(2).Value & ";50.50;kg", lines(3))
        ' The file has 5 lines: the header plus the four grid rows.
        Assert.Equal(5, lines.Length)

        Dim xls As String = Path.Combine(Path.GetTempPath(), "WeighConsoleTests.xls")
        GetType(FWeighList).GetMethod("SaveExcel", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {xls})
        Using fs As New FileStream(xls, FileMode.Open)
            Dim sheet = New NPOI.HSSF.UserModel.HSSFWorkbook(fs).GetSheetAt(0)
            Assert.Equal("Weighs", sheet.SheetName)
            Assert.Equal("NET", sheet.GetRow(0).GetCell(3).StringCellValue)
            Assert.Equal("TOTAL", sheet.GetRow(3).GetCell(0).StringCellValue)
            ' The net cell's text uses a comma as the decimal separator.
            Assert.Equal("50,50", sheet.GetRow(3).GetCell(3).ToString())
        End Using
        form.Close()
        wm.Dispose()
        port.Close()
        File.Delete(csv)
        File.Delete(xls)
    End Sub

    ''' <summary>The SETH USB module behind the instrument's bridge, as FUSBKey reaches it.</summary>
    Private Shared Function Bridge(ByVal inst As Instrument, ByVal disk As String) As SethUsb
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        ' A LastException number of 0 is taken as success for the bridge-mode command, and
        ' CommandState as success for the switch that follows.
        Assert.Equal(0, InstrumentsTests.Run(New CommCommandToBridegmode(port, 1)).LastException.Number)
        Assert.True(InstrumentsTests.Run(New CommCommandSwitchSeth(port)).CommandState)
        Return New SethUsb(port)
    End Function

    Private Shared Function NewDisk() As String
        ' A fresh temporary folder keeps each test's disk apart. README.TXT holds five bytes, and
        ' the long name is expected to list as ALONGN~1.TXT.
        Dim disk As String = Path.Combine(Path.GetTempPath(), "sethdisk" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(disk, "DATA"))
        File.WriteAllText(Path.Combine(disk, "README.TXT"), "hello")
        File.WriteAllText(Path.Combine(disk, "A long name.txt"), "long")
        Return disk
    End Function

    <Fact>
    Public Sub SethUsb_ListsTheFolderDirectoriesFirstAndChangesFolder()
        Dim disk As String = NewDisk()
        Dim usb As SethUsb = Bridge(New Instrument(disk), disk)
        Dim res As SethUsb.SETHUSB_RESULT
        Dim version As String = ""
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_OK, usb.GetVersion(version))
        Assert.Equal(SethModule.Version, version)
        Dim files As List(Of SethUsb.CFile) = usb.ReadDirectory(res)
        ' Sort uses the comparison of CFile, and the expected result puts the directory first.
        files.Sort()
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_OK, res)
        Assert.Equal({"DATA", "ALONGN~1.TXT", "README.TXT"}, files.Select(Function(f) f.Name).ToArray())
        Assert.True(files(0).AttribDirectory)
        Assert.Equal(5, files(2).Size)
        ' Only the dates are compared, so differences in time-of-day precision do not matter.
        Assert.Equal(File.GetLastWriteTime(Path.Combine(disk, "README.TXT")).Date, files(2).FileDateTime.Date)

        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_OK, usb.ChangeDir("DATA"))
        ' An empty folder lists only the "." and ".." entries.
        Assert.Equal({".", ".."}, usb.ReadDirectory(res).Select(Function(f) f.Name).ToArray())
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_NO_FILE, usb.ChangeDir("NONE"))
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_OK, usb.ChangeDir(".."))
        ' After returning with "..", the root again lists its three entries.
        Assert.Equal(3, usb.ReadDirectory(res).Count)
        Directory.Delete(disk, True)
    End Sub

    <Fact>
    Public Sub SethUsb_CopiesAFileWithFramingBytesBothWaysAndRejectsABadCrc()
        Dim disk As String = NewDisk()
        Dim usb As SethUsb = Bridge(New Instrument(disk), disk)
        Dim data(999) As Byte
        ' For each i, the loop picks entry i Mod 8 of an eight-value array whose last entry is i
        ' Mod 256. So the pattern repeats, but every eighth byte changes.
        For i As Integer = 0 To data.Length - 1
            data(i) = CByte({2, 3, &H10, &H1B, &H82, &H90, &HFF, i Mod 256}(i Mod 8))
        Next
        ' The local file sits beside the disk folder, not inside it, so it never appears in
        ' listings. Its name is kept unique by the disk folder's name.
        Dim local As String = Path.Combine(disk, "..", "upload-" & Path.GetFileName(disk) & ".bin")
        File.WriteAllBytes(local, data)
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_OK, usb.CopyFileFrom(local, "UP.BIN"))
        Assert.Equal(data, File.ReadAllBytes(Path.Combine(disk, "UP.BIN")))
        ' A second upload to the same name is refused with RES_FILE_EXISTING.
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_FILE_EXISTING, usb.CopyFileFrom(local, "UP.BIN"))
        Dim back As String = local & ".back"
        ' CopyFileTo is given the expected length, and the copied bytes must match exactly.
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_OK, usb.CopyFileTo("UP.BIN", back, data.Length))
        Assert.Equal(data, File.ReadAllBytes(back))
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_NO_FILE, usb.CopyFileTo("NONE.BIN", back, 0))

        Dim frame As Byte() = SethModule.Encode(New Byte() {Asc("1"), 2, 3, &H10, &H1B, 0})
        Assert.True(usb.TestFrame(frame))
        ' Flipping the low bit of the second-to-last byte must make TestFrame reject the frame it
        ' accepted before.
        frame(frame.Length - 2) = CByte(frame(frame.Length - 2) Xor 1)
        Assert.False(usb.TestFrame(frame))
        File.Delete(local)
        File.Delete(back)
        Directory.Delete(disk, True)
    End Sub

    <Fact>
    Public Sub SethUsb_NewFolderDeleteAndSetTime()
        Dim disk As String = NewDisk()
        Dim usb As SethUsb = Bridge(New Instrument(disk), disk)
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_OK, usb.CreateDirectory("LOGS"))
        Assert.True(Directory.Exists(Path.Combine(disk, "LOGS")))
        ' "logs" matches the existing "LOGS", so names are compared without regard to case.
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_FILE_EXISTING, usb.CreateDirectory("logs"))
        Dim dataDir As New SethUsb.CFile With {.Name = "DATA", .AttribDirectory = True}
        File.WriteAllText(Path.Combine(disk, "DATA", "X.TXT"), "x")
        ' DATA now holds X.TXT, and deleting the non-empty folder gives RES_WRITE_ACCESS_DENIED.
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_WRITE_ACCESS_DENIED, usb.DeleteElement(dataDir))
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_OK, usb.DeleteElement(New SethUsb.CFile With {.Name = "README.TXT"}))
        Assert.False(File.Exists(Path.Combine(disk, "README.TXT")))
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_OK, usb.SetTime(New DateTime(2030, 1, 2, 3, 4, 5)))
        Assert.Equal(SethUsb.SETHUSB_RESULT.RES_OK, usb.CreateDirectory("NEW"))
        ' The folder created after SetTime carries the year that SetTime set, which shows that the
        ' module uses its own clock for new entries.
        Assert.Equal(2030, Directory.GetLastWriteTime(Path.Combine(disk, "NEW")).Year)
        Directory.Delete(disk, True)
    End Sub

    ''' <summary>
    ''' The USB drive window on a module already bridged (-B -C): it lists the disk, and a file
    ''' dropped on the list is copied to the disk under its 8.3 name.
    ''' </summary>
    <Fact>
    Public Sub FUSBKey_ListsTheDiskAndCopiesADroppedFile()
        Dim disk As String = NewDisk()
        Dim inst As New Instrument(disk)
        Dim port As SerialPort = InstrumentsTests.Connect(inst)
        ' These are the same bridge and switch steps as in Bridge, done inline because the form
        ' needs the raw port.
        Assert.Equal(0, InstrumentsTests.Run(New CommCommandToBridegmode(port, 1)).LastException.Number)
        Assert.True(InstrumentsTests.Run(New CommCommandSwitchSeth(port)).CommandState)
        Dim dict As New Dallaza.Dictionary.Dictionary(Path.Combine(Application.StartupPath, "none.ini"), "English")
        Dim form As New FUSBKey(dict, port, True, False, 0, True, -1, False)
        form.Show()
        Dim list As ListView = Control(Of ListView)(form, "lsvFile")
        ' names re-reads the list on every call, so the loops see items added later.
        Dim names = Function() list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
        Dim t0 As DateTime = DateTime.Now
        Do Until names().Contains("README.TXT")
            Application.DoEvents()
            ' Sleep keeps the wait from spinning the processor between message pumps.
            Threading.Thread.Sleep(10)
            Assert.True((DateTime.Now - t0).TotalSeconds < 30, "no listing")
        Loop
        Assert.Equal({"DATA", "ALONGN~1.TXT", "README.TXT"}, names())

        ' A long name with spaces is used so that the disk stores it under the 8.3 name
        ' DROPPE~1.CSV.
        Dim dropped As String = Path.Combine(Path.GetTempPath(), "Dropped weighs " & Path.GetFileName(disk) & ".csv")
        File.WriteAllText(dropped, "1;1;20.00;kg")
        Dim drop As MethodInfo = GetType(FUSBKey).GetMethod("lsvFile_DragDrop", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' The private drag-drop handler is called by reflection with a FileDrop DataObject that
        ' holds the file's path, which acts like a real drop.
        drop.Invoke(form, {list, New DragEventArgs(New DataObject(DataFormats.FileDrop, {dropped}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)})
        Do Until names().Contains("DROPPE~1.CSV")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
            ' t0 is not reset, so this limit of 60 seconds covers both waits together.
            Assert.True((DateTime.Now - t0).TotalSeconds < 60, "dropped file not listed")
        Loop
        ' The file's content must arrive unchanged under the short name.
        Assert.Equal("1;1;20.00;kg", File.ReadAllText(Path.Combine(disk, "DROPPE~1.CSV")))
        form.Close()
        port.Close()
        File.Delete(dropped)
        Directory.Delete(disk, True)
    End Sub
End Class
