Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

Public Class DallazaTests

#Region "Product"
    ' LoadProduct reads only once per run; the tests start it again.
    Private Shared Sub ResetProduct()
        ' Clearing the private static mLoaded through reflection makes the next LoadProduct read
        ' again. If that field is renamed, GetField gives Nothing and this line throws.
        GetType(Dallaza.Product).GetField("mLoaded", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
    End Sub

    <Fact>
    Public Sub LoadProduct_WithoutCustomizationUsesTheBuiltInBranding()
        Dim folder As String = Path.Combine(Application.StartupPath, "Customization")
        ' Both Product tests need no Customization folder beside the application. xUnit runs one
        ' class's tests in turn, and the other test removes the folder it makes.
        Assert.False(Directory.Exists(folder))
        ResetProduct()
        Dallaza.Product.LoadProduct()
        Assert.False(Dallaza.Product.IsCustom)
        ' Without the folder, the built-in name and images apply, -1 marks an unset label
        ' location, and NetUpdate defaults to True.
        Assert.Equal("BelmeTix", Dallaza.Product.ProductName)
        Assert.NotNull(Dallaza.Product.ProductIcon)
        Assert.NotNull(Dallaza.Product.ProductBackImage)
        Assert.Equal(-1, Dallaza.Product.WCWeightLabelLocation.X)
        Assert.True(Dallaza.Product.NetUpdate)
    End Sub

    <Fact>
    Public Sub LoadProduct_ReadsTheCustomizationIni()
        Dim folder As String = Path.Combine(Application.StartupPath, "Customization")
        Assert.False(Directory.Exists(folder))
        Directory.CreateDirectory(folder)
        Try
            ' A 3 by 2 image lets the final assertion tell that all three image settings were
            ' loaded from this file.
            Using logo As New Bitmap(3, 2)
                logo.Save(Path.Combine(folder, "logo.png"), Imaging.ImageFormat.Png)
            End Using
            ' The INI mixes good and bad values. "120, 40" tolerates a space, while "3,-4" and
            ' "80,x" are rejected whole and leave -1,-1. The missing EMAIL key reads as an empty
            ' string.
            File.WriteAllText(Path.Combine(folder, "customization.ini"),
                "[PRODUCT]" & vbCrLf & "NAME=Weigh Suite" & vbCrLf & "COMPANY=Acme" & vbCrLf &
                "IMAGE=logo.png" & vbCrLf & "BACKIMAGE=logo.png" & vbCrLf & "WCSKIN=logo.png" & vbCrLf &
                "WC_WEIGHT_LOC=120, 40" & vbCrLf & "WC_ZERO_LOC=3,-4" & vbCrLf & "WC_TARE_SIZE=80,x" & vbCrLf &
                "NETUPDATE=False" & vbCrLf)
            ResetProduct()
            Dallaza.Product.LoadProduct()
            Assert.True(Dallaza.Product.IsCustom)
            Assert.Equal("Weigh Suite", Dallaza.Product.ProductName)
            Assert.Equal("Acme", Dallaza.Product.Company)
            Assert.Equal("", Dallaza.Product.Email)
            Assert.Equal(New Point(120, 40), Dallaza.Product.WCWeightLabelLocation)
            Assert.Equal(New Point(-1, -1), Dallaza.Product.WCZeroKeyLocation)
            Assert.Equal(New Size(-1, -1), Dallaza.Product.WCTareKeySize)
            Assert.False(Dallaza.Product.NetUpdate)
            Assert.Equal({New Size(3, 2), New Size(3, 2), New Size(3, 2)}, {Dallaza.Product.ProductImage.Size, Dallaza.Product.ProductBackImage.Size, Dallaza.Product.WCSkin.Size})
        Finally
            Directory.Delete(folder, True)
            ResetProduct()
        End Try
    End Sub
#End Region

    <Fact>
    Public Sub DataWeight_FormatsWithNumDecAndUnit()
        Dim w As New Dallaza.DataWeight(12.5D, "kg")
        w.NumDec = 2
        ' The value gets NumDec decimals, then one space and the unit as given, so " g" yields two
        ' spaces. ToString(False) drops the unit.
        Assert.Equal("12.50 kg", w.ToString())
        Assert.Equal("12.50", w.ToString(False))
        w = New Dallaza.DataWeight(-0.125D, " g")
        w.NumDec = 3
        Assert.Equal("-0.125  g", w.ToString())
        Assert.Equal("0", New Dallaza.DataWeight().ToString(False))
    End Sub

#Region "Configuration"
    <Fact>
    Public Sub Configuration_DefaultsWhenTheFileIsMissingOrBroken()
        ' A fresh folder guarantees Configuration.xml is missing. A truncated file below also
        ' yields the defaults rather than an exception.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "cfg_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim cfg As Dallaza.Configuration = Dallaza.Configuration.DeSerializeConfiguration(Path.Combine(dir, "Configuration.xml"))
        Assert.Equal("English", cfg.Language)
        Assert.Equal("CRLF", cfg.Terminator)
        Assert.True(cfg.ShowArchive)
        Assert.False(cfg.Log)
        File.WriteAllText(Path.Combine(dir, "broken.xml"), "<Configuration><Language>")
        Assert.Equal("English", Dallaza.Configuration.DeSerializeConfiguration(Path.Combine(dir, "broken.xml")).Language)
    End Sub

    <Fact>
    Public Sub Configuration_RoundTripAndConnectionString()
        Dim file As String = Path.Combine(Path.GetTempPath(), "cfg_" & Guid.NewGuid().ToString("N") & ".xml")
        Dim cfg As New Dallaza.Configuration
        cfg.Language = "Italiano"
        cfg.DatabasePath = "/data/scales.mdb"
        cfg.ShowPrint = False
        cfg.Log = True
        cfg.SplitterX = "240"
        cfg.SerializeConfiguration(file)
        Dim back As Dallaza.Configuration = Dallaza.Configuration.DeSerializeConfiguration(file)
        Assert.Equal("Italiano", back.Language)
        Assert.False(back.ShowPrint)
        ' ShowSetup was never set, so its default True must survive the round trip.
        Assert.True(back.ShowSetup)
        Assert.True(back.Log)
        Assert.Equal("240", back.SplitterX)
        ' The Boolean indexer builds a connection string around DatabasePath: True picks the 4.0
        ' provider and False the 12.0 one.
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=/data/scales.mdb", back(True))
        Assert.Equal("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=/data/scales.mdb", back(False))
    End Sub

    <Fact>
    Public Sub Configuration_InsertLogWritesCommandsOnlyWhileLogIsOn()
        ' LOG_FILE is shared static state, so it is pointed at a unique file and restored in
        ' Finally, which leaves other tests unaffected.
        Dim saved As String = Dallaza.Configuration.LOG_FILE
        Dallaza.Configuration.LOG_FILE = Path.Combine(Path.GetTempPath(), "log_" & Guid.NewGuid().ToString("N") & ".log")
        Try
            Dim cfg As New Dallaza.Configuration
            ' With Log off, the entry marked True is dropped while the False entry is still
            ' written. Once Log is on, True entries are written too.
            cfg.InsertLog("SELECT 1", True)
            cfg.InsertLog("EXCEPTION;", False)
            cfg.Log = True
            cfg.InsertLog("SELECT 2", True)
            ' Entries are appended with no separator added, and the unique file started empty, so
            ' the text is exactly the two kept entries.
            Assert.Equal("EXCEPTION;SELECT 2", File.ReadAllText(Dallaza.Configuration.LOG_FILE))
        Finally
            Dallaza.Configuration.LOG_FILE = saved
        End Try
    End Sub
#End Region

    <Fact>
    Public Sub HexEncoding_BothWays()
        Dim hex As New Dallaza.HexEncoding
        Dim discarded As Integer
        ' Characters that are not hex digits are skipped and counted as discarded, and so is a
        ' last unpaired digit. Here "-", " " and "1" make 3, leaving bytes 0A and FF.
        Assert.Equal(New Byte() {&HA, &HFF}, hex.GetBytes("0a-FF 1", discarded))
        Assert.Equal(3, discarded)
        Assert.Equal(2, hex.GetByteCount("0a-FF 1"))
        Assert.Equal("0AFF", hex.ToString(New Byte() {10, 255}))
        Assert.Empty(hex.GetBytes("xyz", discarded))
        Assert.True(hex.IsHexFormat("0aFF"))
        Assert.False(hex.IsHexFormat("0aFG"))
        ' Unlike GetBytes, HexToByte throws on an odd digit count instead of dropping the last
        ' digit.
        Assert.Throws(Of ArgumentException)(Function() hex.HexToByte("123"))
    End Sub

#Region "FormSimpleDialog"
    Private Class KeepOpenOnce
        Inherits Dallaza.FormSimpleDialog
        Public Calls As New List(Of Object)
        Public Sub New()
            ' An unknown language name leaves the buttons with their built-in captions, which the
            ' test checks as "&Ok".
            MyBase.New("NoSuchLanguage", True)
        End Sub
        Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As SimpleDialogEventArgs)
            Calls.Add(sender)
            ' Calls.Count is 1 only on the first call, so only the first acceptance is cancelled.
            e.Cancel = (Calls.Count = 1)
        End Sub
        Public Sub ClickOk()
            cmdOk.PerformClick()
        End Sub
        Public Sub ClickCancel()
            cmdCancel.PerformClick()
        End Sub
        Public ReadOnly Property OkText As String
            Get
                Return cmdOk.Text
            End Get
        End Property
    End Class

    <Fact>
    Public Sub FormSimpleDialog_CancelInOnAcceptedKeepsTheDialogOpen()
        Using f As New KeepOpenOnce
            Assert.Equal("&Ok", f.OkText)
            f.Show()
            ' The first OK is cancelled in OnAccepted, so the dialog must stay visible; the second
            ' OK closes it with OK.
            f.ClickOk()
            Assert.True(f.Visible)
            f.ClickOk()
            Assert.False(f.Visible)
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using
        Using f As New KeepOpenOnce
            ' Seeding Calls means any OnAccepted call would leave Cancel False. Closing on Cancel
            ' therefore does not hinge on whether OnAccepted runs for that button.
            f.Calls.Add(Nothing)
            f.Show()
            f.ClickCancel()
            Assert.False(f.Visible)
            Assert.Equal(DialogResult.Cancel, f.DialogResult)
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' A listing, downloads and an upload against a loopback server that sends each transfer in two
    ''' parts with a pause between them, as a slow network does, and closes the data connection at
    ''' its end.
    ''' </summary>
    <Fact>
    Public Sub Ftp_TransfersReadTheDataConnectionToItsEnd()
        Dim control As New TcpListener(IPAddress.Loopback, 0)
        Dim data As New TcpListener(IPAddress.Loopback, 0)
        control.Start()
        data.Start()
        Dim dataPort As Integer = CType(data.LocalEndpoint, IPEndPoint).Port
        Dim listing As Byte() = Text.Encoding.ASCII.GetBytes("-rw-r--r-- 1 ftp ftp 10 Jan 1 2020 scale.diz" & vbCrLf)
        Dim stored As New MemoryStream
        Dim server As New Thread(
            Sub()
                Using c As TcpClient = control.AcceptTcpClient()
                    Dim reader As New StreamReader(c.GetStream())
                    Dim writer As New StreamWriter(c.GetStream()) With {.AutoFlush = True}
                    writer.Write("220 ready" & vbCrLf)
                    Dim line As String = reader.ReadLine()
                    Do While line IsNot Nothing AndAlso line <> "QUIT"
                        If line = "PASV" Then
                            ' The data port is sent as high and low bytes: port 50000 gives
                            ' 195,80, since 195 times 256 plus 80 is 50000.
                            writer.Write(String.Format("227 Entering Passive Mode (127,0,0,1,{0},{1})", dataPort \ 256, dataPort Mod 256) & vbCrLf)
                        ElseIf line.StartsWith("LIST") OrElse line.StartsWith("RETR") OrElse line.StartsWith("STOR") Then
                            ' The data connection is accepted before 150 is sent, so the client
                            ' must connect without waiting for that reply.
                            Using d As TcpClient = data.AcceptTcpClient()
                                writer.Write("150 sending" & vbCrLf)
                                If line.StartsWith("STOR") Then
                                    ' CopyTo ends only when the client closes its side of the data
                                    ' connection, which an upload must do.
                                    d.GetStream().CopyTo(stored)
                                Else
                                    ' Sending 20 bytes and then the rest after pauses means a
                                    ' client that stops at the first read or at a gap gets a
                                    ' shortened copy.
                                    Thread.Sleep(300)
                                    d.GetStream().Write(listing, 0, 20)
                                    Thread.Sleep(300)
                                    d.GetStream().Write(listing, 20, listing.Length - 20)
                                End If
                            End Using
                            ' 226 arrives only after the data connection has closed and a pause.
                            ' The end of the data is therefore known from the closed connection,
                            ' not from 226.
                            Thread.Sleep(300)
                            writer.Write("226 done" & vbCrLf)
                        Else
                            writer.Write("200 ok" & vbCrLf)
                        End If
                        line = reader.ReadLine()
                    Loop
                    writer.Write("221 bye" & vbCrLf)
                End Using
            End Sub)
        server.IsBackground = True
        server.Start()
        Dim ftp As New Dallaza.FTP(IPAddress.Loopback, CType(control.LocalEndpoint, IPEndPoint).Port)
        Assert.True(ftp.Connected)
        Assert.Equal(Text.Encoding.ASCII.GetString(listing), ftp.DirList(".."))
        ' A download of unknown size over an older, longer file of the same name.
        Dim target As String = Path.GetTempFileName()
        ' The old 100-byte file is longer than the listing, so the download must replace it rather
        ' than overwrite its start; the 0 size is the unknown-size case.
        File.WriteAllBytes(target, New Byte(99) {})
        ftp.FtpGetFile("scale.diz", target, 0)
        Assert.Equal(listing, File.ReadAllBytes(target))
        ' A declared size larger than what comes ends with the data connection.
        Dim download As Task = Task.Run(Sub() ftp.FtpGetFile("scale.diz", target, 1000))
        Assert.True(download.Wait(10000))
        Assert.Equal(listing, File.ReadAllBytes(target))
        ' The uploaded file is free again for its program.
        ftp.FtpPutFile(target, "copy.diz", listing.Length)
        Assert.Equal(listing, stored.ToArray())
        ' Opening with FileShare.None succeeds only if FtpPutFile has released its handle on the
        ' file.
        File.Open(target, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        File.Delete(target)
        Assert.Equal(Text.Encoding.ASCII.GetString(listing), ftp.FileDet("scale.diz"))
        ftp.Close()
        ' After QUIT the server writes 221 and ends its thread, and the join is bounded so a stuck
        ' server cannot block the run.
        server.Join(5000)
        control.Stop()
        data.Stop()
    End Sub

End Class
