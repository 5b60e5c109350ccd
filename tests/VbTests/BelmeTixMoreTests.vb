Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' BelmeTix's jobs beside the instrument: the application update (003's UpdateManager), the driver
''' archive's version, the FTP client (009's FTP) against Debian's pyftpdlib server started on a
''' loopback port, and FError's report.
''' </summary>
Public Class BelmeTixMoreTests

    ''' <summary>
    ''' The per-user registry key that holds ProxyEnable and ProxyServer, which the update test
    ''' overwrites and then puts back in its Finally block.
    ''' </summary>
    Private Const INTERNET_SETTINGS As String = "Software\Microsoft\Windows\CurrentVersion\Internet Settings"

    ''' <summary>
    ''' Binding to port 0 makes the OS pick a free loopback port. The port is read back and the
    ''' listener is stopped, which releases the number so the proxy or FTP server started next can
    ''' bind it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' A loopback HTTP proxy that answers every request with body(request line), one per connection.
    ''' </summary>
    Private Shared Function StartProxy(ByVal port As Integer, ByVal body As Func(Of String, String)) As TcpListener
        ' The caller gets this listener back, and its Stop ends the accept loop. AcceptTcpClient
        ' then throws, and the empty Catch lets the thread end without failing the test.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Thread(Sub()
                                Try
                                    Do
                                        ' Each connection serves one request. The request line is
                                        ' read, the headers are drained up to the blank line, one
                                        ' response is written, and Using closes the socket.
                                        Using client As TcpClient = listener.AcceptTcpClient()
                                            Dim stream As NetworkStream = client.GetStream()
                                            Dim reader As New StreamReader(stream)
                                            Dim request As String = reader.ReadLine()
                                            ' Headers end with an empty line. In VB a Nothing
                                            ' string compares equal to "", so a client that closes
                                            ' early also ends this loop instead of spinning on end
                                            ' of stream.
                                            Do While reader.ReadLine() <> ""
                                            Loop
                                            ' The body is encoded once, so Content-Length below
                                            ' counts UTF-8 bytes, not characters.
                                            Dim content As Byte() = Text.Encoding.UTF8.GetBytes(body(request))
                                            ' HTTP/1.0 with Content-Length and Connection: close
                                            ' tells the client how many bytes to read and that no
                                            ' further request comes on this socket.
                                            Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: " & content.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                                            stream.Write(head, 0, head.Length)
                                            stream.Write(content, 0, content.Length)
                                        End Using
                                    Loop
                                Catch ex As Exception
                                End Try
                            End Sub)
        ' A background thread cannot keep the test process alive while it is still blocked in
        ' AcceptTcpClient.
        t.IsBackground = True
        t.Start()
        Return listener
    End Function

    ''' <summary>
    ''' UpdateManager reaches its fixed server through the proxy of the user's Internet settings, which
    ''' getProxy reads; the test points that setting at its own loopback proxy, which serves the
    ''' update folder's listing.
    ''' </summary>
    <Fact>
    Public Sub UpdateManager_ChoosesTheNewestUpdateOfTheListing()
        Dim port As Integer = FreePort()
        Dim requests As New List(Of String)
        ' The assertion below expects 2.10. So Update_7.0 under another folder and Setup_3.0 must
        ' be passed over, and 2.10 must beat 2.9 as a number, although as text "2.10" sorts before
        ' "2.9".
        Dim listing As String = "<a href=""/Updater/Tool/Update_2.9.zip"">Update_2.9.zip</a> <a href=""/Updater/Tool/Update_2.10.zip"">" &
            "Update_2.10.zip</a> <a href=""/Updater/Other/Update_7.0.zip"">Update_7.0.zip</a> <a href=""/Updater/Tool/Setup_3.0.zip"">Setup_3.0.zip</a>"
        ' The proxy thread appends while the test thread reads, hence the lock. Any path with
        ' /Updater/Tool/ gets the listing, and every other request gets an empty page.
        Dim proxy As TcpListener = StartProxy(port, Function(request)
                                                        SyncLock requests
                                                            requests.Add(request)
                                                        End SyncLock
                                                        Return If(request.Contains("/Updater/Tool/"), listing, "<html></html>")
                                                    End Function)
        ' CreateSubKey opens the key writable and creates it if absent. GetValue returns Nothing
        ' for a missing value, and the Finally block uses that to delete the value rather than
        ' restore it.
        Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(INTERNET_SETTINGS)
        Dim oldEnable As Object = key.GetValue("ProxyEnable")
        Dim oldServer As Object = key.GetValue("ProxyServer")
        Try
            key.SetValue("ProxyEnable", 1)
            ' The proxy address is the loopback port where the listener waits.
            key.SetValue("ProxyServer", "127.0.0.1:" & port)
            Updater.UpdateManager.ApplicationName = "Tool"
            ' ApplicationName "Tool" matches the folder of the links that should count, so the
            ' newest of them, 2.10, is expected.
            Assert.Equal("2.10", Updater.UpdateManager.getLastPublishVersion().ToString())
            ' The last request the proxy saw must be a GET of ApplicationFolder_Cloud, which shows
            ' the listing came through the proxy.
            Assert.Contains("GET " & Updater.UpdateManager.ApplicationFolder_Cloud & " ", requests(requests.Count - 1))
            Updater.UpdateManager.ApplicationVersion = "2.9"
            ' Installed 2.9 is older than published 2.10, so this gives True. An equal 2.10 gives
            ' False.
            Assert.True(Updater.UpdateManager.CheckNewVersion())
            Updater.UpdateManager.ApplicationVersion = "2.10"
            Assert.False(Updater.UpdateManager.CheckNewVersion())
            ' With no server there is no new version.
            proxy.Stop()
            Updater.UpdateManager.ApplicationVersion = "1.0"
            ' With the listener stopped, the request fails, and CheckNewVersion still returns
            ' False instead of throwing, even for 1.0.
            Assert.False(Updater.UpdateManager.CheckNewVersion())
        Finally
            ' Under Mono, getProxy closing its own key of this path closes this one too.
            key = Registry.CurrentUser.CreateSubKey(INTERNET_SETTINGS)
            ' DeleteValue with False does not throw when the value is already missing.
            If oldEnable Is Nothing Then key.DeleteValue("ProxyEnable", False) Else key.SetValue("ProxyEnable", oldEnable)
            If oldServer Is Nothing Then key.DeleteValue("ProxyServer", False) Else key.SetValue("ProxyServer", oldServer)
            key.Close()
            ' This stops the proxy also when an assertion failed before the earlier Stop.
            proxy.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' A driver archive name_vX.Y.Z.zip holds its Version.xml, whose three numbers the import compares
    ''' with the name's before CopyDriverFiles lays the driver over Setups, where Setup.XmlSetupFile then
    ''' finds its .xml file for a scale of that version.
    ''' </summary>
    <Fact>
    Public Sub DriverZip_VersionXmlIsReadAndTheDriverCopiedOverSetups()
        ' A GUID in "N" format gives each run its own temp folder.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "drv" & Guid.NewGuid().ToString("N"))
        ' The archive name carries the same 1.2.10 as its Version.xml.
        Dim zipFile As String = Path.Combine(dir, "STANDIN_v1.2.10.zip")
        Directory.CreateDirectory(dir)
        Try
            Using zip As New Ionic.Zip.ZipFile()
                zip.AddEntry("Version.xml", "<XMLVersionFile><Version>1.2.10</Version><DateRevision>12/15/26</DateRevision></XMLVersionFile>")
                zip.AddEntry("Sub/NEW.XML", "<x/>")
                ' This is the file Setup.XmlSetupFile is expected to resolve further down.
                zip.AddEntry("NEWDRV010203EN.xml", "<x/>")
                zip.Save(zipFile)
            End Using
            Dim extracted As String = Path.Combine(dir, "SetupsUpdate")
            Using zip As New Ionic.Zip.ZipFile(zipFile)
                zip.ExtractAll(extracted)
            End Using
            Dim xfv As BelmeTix.XMLVersionFile = BelmeTix.XMLVersionFile.DeserializeXMLFileVersion(Path.Combine(extracted, "Version.xml"))
            ' A parsed file sets ExistRevision and splits Version into its three numbers, here 1,
            ' 2 and 10.
            Assert.True(xfv.ExistRevision)
            Assert.Equal({1, 2, 10}, {xfv.MajorVersion, xfv.MinorVersion, xfv.SubVersion})
            ' A missing file yields an object whose ExistRevision is False, not Nothing and not an
            ' exception.
            Assert.False(BelmeTix.XMLVersionFile.DeserializeXMLFileVersion(Path.Combine(dir, "none.xml")).ExistRevision)
            Dim setups As String = Path.Combine(Application.StartupPath, "Setups")
            ' CopyDriverFiles returns True and copies the whole tree, including Version.xml and
            ' the Sub folder.
            Assert.True(BelmeTix.FMain.CopyDriverFiles(extracted, setups))
            Assert.Equal("1.2.10", BelmeTix.XMLVersionFile.DeserializeXMLFileVersion(Path.Combine(setups, "Version.xml")).Version)
            Assert.True(File.Exists(Path.Combine(setups, "Sub", "NEW.XML")))
            ' A source folder that does not exist makes CopyDriverFiles return False.
            Assert.False(BelmeTix.FMain.CopyDriverFiles(Path.Combine(dir, "none"), setups))
            Dim scale As New BelmeTix.Scale With {.Version = New BelmeTix.Version With {.ay = "0100010203NEWDRV  EN001100111111"}}
            ' The expected path is built with backslashes after StartupPath.
            Assert.Equal(Application.StartupPath & "\Setups\NEWDRV010203EN.xml", New BelmeTix.Setup(scale).XmlSetupFile())
        Finally
            ' Cleanup removes the temp folder and only what was copied into Setups, leaving Setups
            ' itself in place.
            Directory.Delete(dir, True)
            Directory.Delete(Path.Combine(Application.StartupPath, "Setups", "Sub"), True)
            File.Delete(Path.Combine(Application.StartupPath, "Setups", "Version.xml"))
            File.Delete(Path.Combine(Application.StartupPath, "Setups", "NEWDRV010203EN.xml"))
        End Try
    End Sub

    ''' <summary>
    ''' FScale's model list reads every driver file of Setups, Version.xml too, through
    ''' ScaleModels.ReadVersionInfo; the installed version is still read afterwards. A custom
    ''' models.xml whose model has an empty description still loads.
    ''' </summary>
    <Fact>
    Public Sub ScaleModels_ReadVersionInfoLeavesVersionXmlReadable()
        Dim setups As String = Path.Combine(Application.StartupPath, "Setups")
        Dim custom As String = Path.Combine(Application.StartupPath, "Customization")
        ' Version.xml is placed among the driver files, so the loop below passes it to
        ' ReadVersionInfo too.
        File.WriteAllText(Path.Combine(setups, "Version.xml"), "<XMLVersionFile><Version>1.0.0</Version></XMLVersionFile>")
        Try
            ' vers, mver, lang and update are filled through ByRef and carried across every call
            ' of the loop.
            Dim vers As String = "", mver As String = "", lang As String = "", update As Boolean
            For Each f As String In Directory.GetFiles(setups, "*.xml")
                BelmeTix.ScaleModels.ReadVersionInfo("STANDIN", f, Path.GetFileName(f), vers, mver, lang, update)
            Next
            Assert.Equal("STANDIN010203EN", vers)
            ' After the loop, Version.xml must still deserialize to 1.0.0.
            Assert.Equal("1.0.0", BelmeTix.XMLVersionFile.DeserializeXMLFileVersion(Path.Combine(setups, "Version.xml")).Version)
            Directory.CreateDirectory(Path.Combine(custom, "Instruments"))
            ' DESCRIPTION is an empty element, the case that must still load.
            File.WriteAllText(Path.Combine(custom, "Instruments", "models.xml"), "<MODELS><MODEL><NAME>PLAIN</NAME><DESCRIPTION/></MODEL></MODELS>")
            Dim models As BelmeTix.ScaleModels.SModel() = New BelmeTix.ScaleModels(False).Models
            Assert.Equal("PLAIN", models.Single().Name)
            ' The empty element reads back as "" at index (1, 0).
            Assert.Equal("", models.Single().Description(1, 0))
        Finally
            File.Delete(Path.Combine(setups, "Version.xml"))
            ' Customization is removed only if it exists at this point.
            If Directory.Exists(custom) Then Directory.Delete(custom, True)
        End Try
    End Sub

    ''' <summary>
    ''' FFtp's client: anonymous login, the webupdate folder's listing and a download, against
    ''' Debian's pyftpdlib server on a loopback port.
    ''' </summary>
    <Fact>
    Public Sub Ftp_ListsAndDownloadsTheWebupdateFolder()
        Dim root As String = Path.Combine(Path.GetTempPath(), "ftp" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "webupdate"))
        ' VB array bounds are inclusive, so this holds 100001 bytes.
        Dim content As Byte() = New Byte(100000) {}
        ' The fixed seed makes the file content the same on every run.
        Dim rnd As New Random(15)
        rnd.NextBytes(content)
        File.WriteAllBytes(Path.Combine(root, "webupdate", "MODEL.diz"), content)
        File.WriteAllText(Path.Combine(root, "webupdate", "MODEL010203EN.XML"), "<x/>")
        Dim port As Integer = FreePort()
        ' pyftpdlib serves the -d folder on the -i address and -p port. Output is redirected so
        ' the server does not write to the test console.
        Dim server As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & port & " -d """ & root & """") With {
            .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        Try
            Dim ftp As Dallaza.FTP = Nothing
            ' The server starts asynchronously, so the connection is retried up to 50 times, 100
            ' ms apart, which allows about five seconds.
            For i As Integer = 1 To 50
                ftp = New Dallaza.FTP(IPAddress.Loopback, port)
                If ftp.Connected Then Exit For
                Thread.Sleep(100)
            Next
            Assert.True(ftp.Connected)
            ftp.IdVerify("anonymous", "")
            ' 250 is the FTP reply for a completed file action, here the change of folder.
            Assert.StartsWith("250", ftp.FtpCommand("CWD webupdate"))
            Dim listing As String = ftp.DirList("..")
            Assert.Contains("MODEL.diz", listing)
            Assert.Contains("MODEL010203EN.XML", listing)
            ' The download goes to root, outside webupdate, so it never overwrites the file being
            ' sent.
            Dim target As String = Path.Combine(root, "MODEL.diz")
            ftp.FtpGetFile("MODEL.diz", target, content.Length)
            ' The downloaded file must match the random content byte for byte.
            Assert.Equal(content, File.ReadAllBytes(target))
            ' The connection still answers after the transfer.
            Assert.Contains("MODEL.diz", ftp.DirList(".."))
            ftp.Close()
        Finally
            ' WaitForExit follows Kill so the server has ended before its folder is deleted.
            server.Kill()
            server.WaitForExit()
            Directory.Delete(root, True)
        End Try
    End Sub

    ''' <summary>
    ''' FError's report after an unhandled exception: LastException.xml and a zip beside the program of
    ''' the database, Configuration.xml, Port.xml and LastException.xml. Its closing message box is
    ''' closed by a timer.
    ''' </summary>
    <Fact>
    Public Sub ErrorReport_ZipsTheDatabaseTheSettingsAndTheException()
        Dim dir As String = Application.StartupPath
        Dim made As New List(Of String)
        ' Files are written only where they are missing. made records what this test created, so
        ' cleanup deletes nothing that was there before.
        For Each name As String In {"data.mdb", "Configuration.xml", "Port.xml"}
            Dim f As String = Path.Combine(dir, name)
            If Not File.Exists(f) Then
                ' data.mdb gets plain text. Each XML file gets an empty root named after it, for
                ' example <Configuration/>.
                File.WriteAllText(f, If(name = "data.mdb", "db", "<" & Path.GetFileNameWithoutExtension(name) & "/>"))
                made.Add(f)
            End If
        Next
        ' Zips already present are recorded, so Except below singles out the one this report
        ' makes.
        Dim before As String() = Directory.GetFiles(dir, "Error*.zip")
        ' A Windows Forms timer ticks on the UI thread while a modal loop runs. Every 200 ms it
        ' closes each open form except the report.
        Dim closer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    ' ToArray copies OpenForms first, because closing a form
                                    ' changes that collection during the loop.
                                    For Each form As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                        If TypeOf form IsNot BelmeTix.FError Then form.Close()
                                    Next
                                End Sub
        Dim report As New BelmeTix.FError()
        Try
            closer.Start()
            ' btnReport_Click is a non-public instance method. Reflection calls it with a Nothing
            ' sender and empty EventArgs.
            report.GetType().GetMethod("btnReport_Click", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(report, {Nothing, EventArgs.Empty})
            closer.Stop()
            Dim zips As String() = Directory.GetFiles(dir, "Error*.zip").Except(before).ToArray()
            ' Exactly one new Error zip is expected. It and LastException.xml join made for
            ' cleanup.
            Assert.Single(zips)
            made.Add(zips(0))
            made.Add(Path.Combine(dir, "LastException.xml"))
            Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(zips(0))
                ' An ordinal sort puts uppercase names before lowercase, so data.mdb comes last.
                Assert.Equal({"Configuration.xml", "LastException.xml", "Port.xml", "data.mdb"}, zip.EntryFileNames.OrderBy(Function(n) n, StringComparer.Ordinal).ToArray())
                Using ms As New MemoryStream()
                    ' The entry is extracted to memory and parsed without writing a file.
                    zip("LastException.xml").Extract(ms)
                    Dim xml As XDocument = XDocument.Parse(Text.Encoding.UTF8.GetString(ms.ToArray()))
                    ' The report records StartupPath in its path element and includes a stacktrace
                    ' element.
                    Assert.Equal(Application.StartupPath, xml.Root.Element("path").Value)
                    Assert.NotNull(xml.Root.Element("stacktrace"))
                End Using
            End Using
        Finally
            ' The timer and form are disposed first, then every file this test created or caused
            ' is deleted.
            closer.Dispose()
            report.Dispose()
            For Each f As String In made
                File.Delete(f)
            Next
        End Try
    End Sub

End Class
