''' <summary>
''' The port settings dialog of SerialPort.Config. It edits the Rs232 settings read from
''' configFile (the XML text itself when useStream is True). OK saves them to that file, or with
''' useStream keeps them for SerializedXml; Cancel leaves them as they were.
''' </summary>
Public Class FSerialPortConfig
    Inherits Form

    ''' <summary>
    ''' Translation source for every caption; when it is Nothing, GetText returns the English
    ''' default passed with each key.
    ''' </summary>
    Private mDict As Dictionary.Dictionary
    Private mConfigFile As String
    Private mUseStream As Boolean
    ''' <summary>
    ''' The settings being edited. Only btnOk_Click writes the controls back into it, so after
    ''' Cancel it still holds what was read from the file or text.
    ''' </summary>
    Private mRs As Rs232

    Private cboMedia As New ComboBox
    Private numPort As New NumericUpDown
    Private cboBaud As New ComboBox
    Private cboParity As New ComboBox
    Private cboDataBit As New ComboBox
    Private cboStopBit As New ComboBox
    Private txtIP As New TextBox
    Private numTcpPort As New NumericUpDown
    Private chkUdp As New CheckBox
    Private num485 As New NumericUpDown
    Private numPacketSize As New NumericUpDown
    Private numInterval As New NumericUpDown
    Private chkLockBaud As New CheckBox
    Private WithEvents btnOk As New Button
    Private btnCancel As New Button

    <CLSCompliant(False)>
    Public Sub New(ByVal dict As Dictionary.Dictionary, ByVal editEnabled As Boolean, ByVal configFile As String, ByVal useStream As Boolean)
        mDict = dict
        mConfigFile = configFile
        mUseStream = useStream
        ' With useStream, configFile holds the XML text itself rather than a file path.
        If useStream Then
            mRs = Rs232.DeSerializePortFromStream(configFile)
        Else
            mRs = Rs232.DeSerializePort(configFile)
        End If

        Me.Text = GetText("TXT_PORT_CONFIG", "Port configuration")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.AutoSize = True
        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' The item order must follow Rs232.ComMedia from Com_Serial_port to Com_Pipe, because
        ' ShowSettings and btnOk_Click convert between index and value by subtracting or adding
        ' Com_Serial_port.
        cboMedia.Items.AddRange(New Object() {GetText("TXT_PORT_SERIAL", "Serial port"), GetText("TXT_PORT_SOCKET", "Network (socket)"), GetText("TXT_PORT_PIPE", "Simulator (pipe)")})
        ' cboBaud is left out of the DropDownList loop below, so a rate not in this list can be
        ' typed; btnOk_Click checks it.
        cboBaud.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"})
        ' The list index is the Rs232.DataParity value itself, in both directions.
        cboParity.Items.AddRange(New Object() {"None", "Odd", "Even", "Mark"})
        cboDataBit.Items.AddRange(New Object() {"7", "8"})
        cboStopBit.Items.AddRange(New Object() {"1", "2"})
        For Each cbo As ComboBox In New ComboBox() {cboMedia, cboParity, cboDataBit, cboStopBit}
            cbo.DropDownStyle = ComboBoxStyle.DropDownList
        Next
        ' These limits match the clamps in ShowSettings, since setting NumericUpDown.Value outside
        ' Minimum..Maximum throws.
        numPort.Maximum = 255
        numTcpPort.Maximum = 65535
        ' -1 stands for no 485 address.
        num485.Minimum = -1
        num485.Maximum = 99
        numPacketSize.Maximum = 4096
        numInterval.Maximum = 10000
        chkUdp.Text = "UDP"
        chkLockBaud.Text = GetText("TXT_PORT_LOCKBAUD", "Lock baud rate")

        ' With two columns, each AddRow call fills one row: caption on the left, editor on the
        ' right.
        Dim grid As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Dock = DockStyle.Fill, .Padding = New Padding(8)}
        AddRow(grid, GetText("TXT_PORT_MEDIA", "Connection"), cboMedia)
        AddRow(grid, GetText("TXT_PORT_COM", "COM port"), numPort)
        AddRow(grid, GetText("TXT_PORT_BAUD", "Baud rate"), cboBaud)
        AddRow(grid, GetText("TXT_PORT_PARITY", "Parity"), cboParity)
        AddRow(grid, GetText("TXT_PORT_DATABIT", "Data bits"), cboDataBit)
        AddRow(grid, GetText("TXT_PORT_STOPBIT", "Stop bits"), cboStopBit)
        AddRow(grid, GetText("TXT_PORT_IP", "IP address"), txtIP)
        AddRow(grid, GetText("TXT_PORT_TCP", "TCP port"), numTcpPort)
        AddRow(grid, "", chkUdp)
        AddRow(grid, GetText("TXT_PORT_485", "485 address (-1 none)"), num485)
        AddRow(grid, GetText("TXT_PORT_PACKET", "Packet size"), numPacketSize)
        AddRow(grid, GetText("TXT_PORT_INTERVAL", "Packets interval (ms)"), numInterval)
        AddRow(grid, "", chkLockBaud)
        btnOk.Text = GetText("TXT_OK", "OK")
        btnCancel.Text = GetText("TXT_CANCEL", "Cancel")
        btnCancel.DialogResult = DialogResult.Cancel
        Dim buttons As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Fill}
        buttons.Controls.Add(btnCancel)
        buttons.Controls.Add(btnOk)
        grid.Controls.Add(buttons)
        grid.SetColumnSpan(buttons, 2)
        Me.Controls.Add(grid)
        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel

        ShowSettings()
        ' Every row control is disabled when editing is off. The button panel stays enabled so
        ' Cancel still closes the dialog, and btnOk, which sits inside that panel, is disabled on
        ' its own below.
        For Each c As Control In grid.Controls
            If c IsNot buttons Then c.Enabled = editEnabled
        Next
        btnOk.Enabled = editEnabled
    End Sub

    Private Function GetText(ByVal key As String, ByVal text As String) As String
        If mDict Is Nothing Then Return text
        Return mDict.GetText(key, text)
    End Function

    Private Shared Sub AddRow(ByVal grid As TableLayoutPanel, ByVal caption As String, ByVal editor As Control)
        grid.Controls.Add(New Label With {.Text = caption, .AutoSize = True, .Anchor = AnchorStyles.Left})
        editor.Width = 160
        grid.Controls.Add(editor)
    End Sub

    Private Sub ShowSettings()
        With mRs
            If .CommunicationMedia >= Rs232.ComMedia.Com_Serial_port AndAlso .CommunicationMedia <= Rs232.ComMedia.Com_Pipe Then
                ' Example: a value of Com_Serial_port + 2 selects index 2, the pipe item. A value
                ' outside the range falls back to the serial port.
                cboMedia.SelectedIndex = .CommunicationMedia - Rs232.ComMedia.Com_Serial_port
            Else
                cboMedia.SelectedIndex = 0
            End If
            ' A stored value out of range is shown clamped, so a port of 300 shows as 255 and is
            ' saved as 255 if OK is pressed.
            numPort.Value = Math.Max(0, Math.Min(.Port, 255))
            ' Text rather than SelectedItem, so a rate not in the list still shows.
            cboBaud.Text = .BaudRate.ToString
            cboParity.SelectedIndex = .Parity
            ' A DataBit other than 7 or 8 leaves nothing selected; btnOk_Click then keeps the old
            ' DataBit.
            cboDataBit.SelectedItem = .DataBit.ToString
            ' Stop bits 1 and 2 map to indexes 0 and 1; btnOk_Click adds the 1 back.
            cboStopBit.SelectedIndex = .StopBit - 1
            txtIP.Text = .IPAddress
            numTcpPort.Value = Math.Max(0, Math.Min(.TCPPort, 65535))
            chkUdp.Checked = .Udp
            num485.Value = Math.Max(-1, Math.Min(.Address485, 99))
            numPacketSize.Value = Math.Max(0, Math.Min(.MaxPacketSize, 4096))
            numInterval.Value = Math.Max(0, Math.Min(.PacketsInterval, 10000))
            chkLockBaud.Checked = .LockBaudRate
        End With
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        Dim baud As Integer
        ' Empty, non-numeric, zero or negative text shows a warning and leaves the dialog open
        ' with nothing changed.
        If Not Integer.TryParse(cboBaud.Text, baud) OrElse baud <= 0 Then
            MessageBox.Show(GetText("TXT_PORT_BAUD", "Baud rate") & "?", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        With mRs
            .CommunicationMedia = CType(cboMedia.SelectedIndex + Rs232.ComMedia.Com_Serial_port, Rs232.ComMedia)
            .Port = CInt(numPort.Value)
            .BaudRate = baud
            .Parity = CType(cboParity.SelectedIndex, Rs232.DataParity)
            If cboDataBit.SelectedItem IsNot Nothing Then .DataBit = CInt(cboDataBit.SelectedItem)
            .StopBit = CType(cboStopBit.SelectedIndex + 1, Rs232.DataStopBit)
            .IPAddress = txtIP.Text.Trim
            .TCPPort = CInt(numTcpPort.Value)
            .Udp = chkUdp.Checked
            .Address485 = CInt(num485.Value)
            .MaxPacketSize = CInt(numPacketSize.Value)
            .PacketsInterval = CInt(numInterval.Value)
            .LockBaudRate = chkLockBaud.Checked
        End With
        ' With useStream nothing is written here; the caller reads the result through
        ' SerializedXml.
        If Not mUseStream Then mRs.SerializePort(mConfigFile)
        ' Setting DialogResult closes the modal dialog with OK.
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' The settings as Rs232's XML: the edited ones after OK, the given ones otherwise.
    ''' </summary>
    Public Function SerializedXml() As String
        ' Reflects the edits only after OK, because Cancel never touches mRs.
        Return mRs.SerializePortToXml()
    End Function
End Class
