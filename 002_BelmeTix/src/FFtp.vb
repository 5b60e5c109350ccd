Imports System.IO
Imports System.ComponentModel
Imports Dallaza

Partial Public Class FFtp
  Inherits FormSimpleDialog

#Region " Windows Form Designer generated code "

  Public Sub New()
    MyBase.New()
    'This call is required by the Windows Form Designer.
    InitializeComponent()
  End Sub

#End Region

  Private WithEvents oFTP As FTP
  '-----------------------------
  Private Sub FFtp_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    ' The timer delays the FTP connection until after the form has loaded, so the dialog can
    ' appear before the listing starts.
    Timer1.Enabled = True
    Application.DoEvents()
  End Sub
  '-----------------------------
  Private Sub CaricaFile(DirList As String)
    Dim oFileFTP As FileFTP
    Dim oFiles As FilesFTP
    Dim oConfig As Configuration = Configuration.DeSerializeConfiguration()
    Dim oItem As ListViewItem
    Dim strPath As String = ""

    cmdCancel.Enabled = False
    ProgressBar1.Visible = False
    lblWait.Visible = True
    Me.SetCursor(Cursors.WaitCursor)
    lvwFiles.Items.Clear()
    oFiles = New FilesFTP(DirList)

    For Each oFileFTP In oFiles
      If oFileFTP.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).EndsWith("XML") Then
        strPath = Application.StartupPath & "\Setups"
      ElseIf oFileFTP.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).EndsWith("DIZ") Then
        strPath = oConfig.DizFileFolder
      Else
        strPath = Application.StartupPath
      End If
      If Not File.Exists(strPath & "\" & oFileFTP.Name) Then
        oItem = lvwFiles.Items.Add(oFileFTP.Name)
        ' Integer division rounds down, so 2048 bytes shows as "2 KB" and 500 bytes shows as "0
        ' KB".
        oItem.SubItems.Add(Format(oFileFTP.Size \ 1024, "#,##0") & " KB")
        oItem.SubItems.Add(oFileFTP.LastUpdateDate.ToShortDateString)
        ' This column holds the raw byte count. OnAccepted reads it as the progress maximum and
        ' the expected length of the download.
        oItem.SubItems.Add(oFileFTP.Size.ToString)
        If oFileFTP.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).EndsWith("DIZ") Then
          oItem.ImageIndex = 0
        ElseIf oFileFTP.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).EndsWith("XML") Then
          oItem.ImageIndex = 3
        Else
          oItem.ImageIndex = 2
        End If
      End If
    Next

    Me.SetCursor(Cursors.Default)
    lblWait.Visible = False
    cmdCancel.Enabled = True
  End Sub
  '-----------------------------
  Private Sub oFTP_Transferring(intTransferred As Integer, intTotalFile As Integer) Handles oFTP.Transferring
    ' The value must stay within the Maximum that OnAccepted sets from that file's byte count.
    ProgressBar1.Value = intTransferred
    Application.DoEvents()
  End Sub
  '-----------------------------
  Private Sub lvwFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwFiles.SelectedIndexChanged
    ' OK is enabled only while at least one file is selected.
    cmdOk.Enabled = (lvwFiles.SelectedItems.Count > 0)
  End Sub
  '-----------------------------
  Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
    ' This local variable hides the WithEvents field, so listing from here raises no Transferring
    ' events and leaves the progress bar alone.
    Dim oFTP As FTP
    Dim oConfig As Configuration = Configuration.DeSerializeConfiguration()

    ' Turning the timer off at once makes this connect-and-list step run a single time.
    Timer1.Enabled = False
    Application.DoEvents()

    oFTP = New FTP(oConfig.FtpSite, 21)
    If oFTP.Connected Then
      ' Logs in anonymously with an empty password.
      oFTP.IdVerify("anonymous", "")
      oFTP.FtpCommand("CWD webupdate")
      CaricaFile(oFTP.DirList(".."))
      oFTP.Close()
    Else
      Me.Hide()
      Application.DoEvents()
      MessageBox.Show(Me, "Impossible to connect to WEBUPDATE: please connect to internet and retry!!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Me.Close()
    End If
  End Sub
  '-----------------------------
  Protected Overrides Sub OnAccepted(sender As Object, e As SimpleDialogEventArgs)
    Dim oItem As ListViewItem
    Dim strPath As String = ""
    Dim config As Configuration

    If lvwFiles.SelectedItems.Count > 0 Then
      cmdOk.Enabled = False
      cmdCancel.Enabled = False
      ProgressBar1.Visible = True
      Me.SetCursor(Cursors.WaitCursor)
      config = Configuration.DeSerializeConfiguration()
      ' Assigning the WithEvents field here lets each download's Transferring events drive the
      ' progress bar.
      oFTP = New FTP(config.FtpSite, 21)
      oFTP.IdVerify("anonymous", "")
      oFTP.FtpCommand("CWD webupdate")
      For Each oItem In lvwFiles.SelectedItems
        ' The progress bar is reset for each file, so it shows the progress of one download, not
        ' the total.
        ProgressBar1.Maximum = CInt(oItem.SubItems(3).Text)
        If oItem.Text.ToUpper(Globalization.CultureInfo.InvariantCulture).EndsWith("XML") Then
          strPath = Application.StartupPath & "\Setups"
        ElseIf oItem.Text.ToUpper(Globalization.CultureInfo.InvariantCulture).EndsWith("DIZ") Then
          strPath = config.DizFileFolder
        Else
          strPath = Application.StartupPath
        End If
        oFTP.FtpGetFile(oItem.SubItems(0).Text, strPath & "\" & oItem.SubItems(0).Text, CInt(oItem.SubItems(3).Text))
        oItem.Remove()
        Application.DoEvents()
      Next
      ' The files just downloaded now exist locally, so the refresh drops them from the list.
      CaricaFile(oFTP.DirList(".."))
      oFTP.Close()
      Me.SetCursor(Cursors.Default)
      cmdCancel.Enabled = True
      ProgressBar1.Visible = False
      ' The accept is marked cancelled after the downloads, so the dialog stays open and shows the
      ' refreshed list.
      e.Cancel = True
    End If
  End Sub
  '-----------------------------
  Private Class FilesFTP
    Inherits CollectionBase
    '---------------------------
    Public Sub New(Value As String)
      ' The listing is split on carriage returns. Any line feed left over stays in the next entry
      ' and is dealt with by FileFTP.
      Dim Files As String() = Value.Split(ChrW(13))
      Dim oFile As String
      For Each oFile In Files
        ' Skips blank lines, including lines that hold only a leftover line feed.
        If oFile.Trim.Length > 1 Then
          ' Directory entries are left out, so only files are listed.
          If oFile.LastIndexOf("<DIR>") = -1 Then
            InnerList.Add(New FileFTP(oFile))
          End If
        End If
      Next
    End Sub
  End Class
  '-----------------------------
  Private Class FileFTP
    Public Name As String
    Public LastUpdateDate As Date
    Public Size As Integer
    '---------------------------
    Friend Sub New(Value As String)
      Dim sValues As String() = Value.Replace(ChrW(13), "").Replace(ChrW(10), "").Split(" "c)
      Dim oValue As String
      Dim oException As Exception
      Dim fields As String() = Value.Split(New Char() {" "c, ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)

      ' A first field of ten characters, such as "-rw-r--r--", marks a Unix-style line.
      If fields.Length >= 9 AndAlso fields(0).Length = 10 Then
        ' A Unix server's line: permissions, links, owner, group, size, month, day, time or year, name.
        Size = Integer.Parse(fields(4))
        Name = fields(fields.Length - 1)
        ' A field 7 that contains a colon is a time of day, so only the month and day are parsed.
        ' Otherwise field 7 is the year.
        Date.TryParse(fields(5) & " " & fields(6) & If(fields(7).Contains(":"), "", " " & fields(7)), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, LastUpdateDate)
        Exit Sub
      End If
      ' For any other format, each token is sorted by its shape. Because the name comes last on
      ' the line, it overwrites any earlier token that was taken as a name, such as a time.
      For Each oValue In sValues
        If oValue.Length = 8 AndAlso oValue.IndexOf("-") > -1 Then
          Try
            oValue = oValue.Trim.ToString
            ' The date is read as MM-DD-YY with two-digit years. For example, "03-15-04" becomes
            ' 2004.
            LastUpdateDate = New Date(2000 + Integer.Parse(oValue.Substring(6, 2)), Integer.Parse(oValue.Substring(0, 2)), Integer.Parse(oValue.Substring(3, 2)))
            ' Years 65 to 99 are moved back a century, so "03-15-98" becomes 1998 rather than
            ' 2098.
            If CLng(oValue.Substring(6, 2)) >= 65 Then
              LastUpdateDate = LastUpdateDate.AddYears(-100)
            End If
          Catch ex As Exception
            ' A token that looks like a date but does not parse leaves LastUpdateDate unchanged.
            oException = ex
          End Try
        ElseIf IsNumeric(oValue) Then
          Size = Integer.Parse(oValue)
        ElseIf oValue.Length > 0 Then
          Name = oValue
        End If
      Next
    End Sub
  End Class
  '-----------------------------
End Class
