/*
 * Builds a three-tab configuration dialog entirely in code and moves values between its controls
 * and a Config. Each group is laid out with a running vertical cursor, _Y: Group resets it, Row
 * and Check advance it, and EndGroup sizes the group from it, so those calls must be made in that
 * order for each group. The constructor fills the controls through ShowConfig. Execute reads them
 * back with ReadConfig only after an OK result. List controls hold Config's own tables and enum
 * values, so selecting and reading them works on those item objects.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;

namespace ComTester
{
	/// <summary>
	/// The dialog of Config.Configure. It edits a copy of the configuration (Clone) and copies it
	/// back (CopyTo) only on OK, so Cancel leaves the configuration as it was. editorpath is the
	/// program that the Edit button opens the script with.
	/// </summary>
	public class FConfig : Form
	{
		private Form _Owner;
		/// <summary>
		/// The caller's configuration; it is written only through CopyTo in Execute.
		/// </summary>
		private Config _Config;
		/// <summary>
		/// The copy that ShowConfig reads and ReadConfig writes.
		/// </summary>
		private Config _Work;
		private string _EditorPath;
		/// <summary>
		/// The group that Add, Row and Check put their controls into; it is set by Group.
		/// </summary>
		private GroupBox _Group;
		/// <summary>
		/// Vertical position of the next row inside _Group; it is reset to 20 by Group.
		/// </summary>
		private int _Y;

		private RadioButton rbSerial, rbNet, rbPipe;
		private ComboBox cmbPortName, cmbBaudRate, cmbParity, cmbDataBits, cmbStopBits, cmbHandshake;
		private ComboBox cmbNetProtocol;
		private TextBox txtNetRemoteIp;
		private NumericUpDown nudNetRemotePort, nudNetLocalPort, nudReconnectRetries;
		private CheckBox chkIsServer, chkReconnect;
		private TextBox txtPipeName;
		private CheckBox chkIsServerPipe, chkReconnectPipe;
		private NumericUpDown nudPipeReconnectRetries;
		private ComboBox cmbNewLineRx, cmbNewLineTx;
		private NumericUpDown nudCustomNewLineRx, nudCustomNewLineTx, nudRxMaxChars;
		private CheckBox chkRxNewLineTimeout, chkRxOneLine, chkRxTimeOut, chkTxNewLineNoTerm, chkTxOneLine;
		private TextBox txtLogFile;
		private NumericUpDown nudLogSplitSize;
		private CheckBox chkStartUpLogEnable;
		private ComboBox cmbCodepage, cmbDispChars;
		private NumericUpDown nudDispCharsBelowEqual;
		private CheckBox chkRxTxSplit;
		private NumericUpDown nudSendInterval, nudSendCounter, nudWaitInterval;
		private CheckBox chkWaitAnswer;
		private TextBox txtLastScript, txtSavedCommands;
		private Button btnEditScript;
		private CheckBox chkScriptAutoRun;
		private Button btnOK, btnCancel;

		public FConfig(Form owner, Config config, string editorpath)
		{
			_Owner = owner;
			_Config = config;
			_Work = config.Clone();
			_EditorPath = editorpath;
			InitializeComponent();
			// Must run after InitializeComponent, because it sets the selections and values of
			// controls created there.
			ShowConfig(_Work);
		}

		/// <summary>
		/// Shows the dialog. On OK the edited fields are written to the configuration and the
		/// result is true; on Cancel the configuration is left unchanged and the result is false.
		/// </summary>
		public bool Execute()
		{
			if (ShowDialog(_Owner) != DialogResult.OK) return false;
			// Reading the controls into _Work before copying makes CopyTo carry every edited
			// field, including fields whose controls were not touched.
			ReadConfig(_Work);
			_Work.CopyTo(_Config);
			return true;
		}

		/// <summary>
		/// Positions are fixed pixel values. Add does not move _Y, so the radio row sets _Y = 44 by
		/// hand before EndGroup. The three radio buttons share one group, so checking one clears
		/// the others.
		/// </summary>
		private void InitializeComponent()
		{
			Text = "Configuration";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterParent;
			ClientSize = new Size(600, 520);

			TabControl tabs = new TabControl();
			tabs.Name = "tabs";
			tabs.SetBounds(8, 8, 584, 470);
			Controls.Add(tabs);

			// Connection: the type and the serial port, network and pipe settings.
			TabPage page = new TabPage("Connection");
			tabs.TabPages.Add(page);
			Group(page, "Type", 8, 6, 560);
			rbSerial = Add(new RadioButton(), "rbSerial", "Serial port", 10, 18, 110);
			rbNet = Add(new RadioButton(), "rbNet", "Network", 130, 18, 110);
			rbPipe = Add(new RadioButton(), "rbPipe", "Pipe", 250, 18, 110);
			_Y = 44;
			EndGroup();

			Group(page, "Serial port", 8, 60, 270);
			cmbPortName = Row(Combo("cmbPortName", ComboBoxStyle.DropDown), "Port");
			cmbPortName.Items.AddRange(Config.AvailableSerialPorts().ToArray());
			cmbBaudRate = Row(Combo("cmbBaudRate", ComboBoxStyle.DropDown), "Baud rate");
			foreach (int baud in Config.BAUD_RATE) cmbBaudRate.Items.Add(baud.ToString());
			cmbParity = Row(Combo("cmbParity", ComboBoxStyle.DropDownList), "Parity");
			cmbParity.Items.AddRange(Config.PARITY);
			cmbDataBits = Row(Combo("cmbDataBits", ComboBoxStyle.DropDownList), "Data bits");
			foreach (int bits in Config.DATABITS) cmbDataBits.Items.Add(bits);
			cmbStopBits = Row(Combo("cmbStopBits", ComboBoxStyle.DropDownList), "Stop bits");
			cmbStopBits.Items.AddRange(Config.STOPBITS);
			cmbHandshake = Row(Combo("cmbHandshake", ComboBoxStyle.DropDownList), "Handshake");
			cmbHandshake.Items.AddRange(Config.HANDSHAKE);
			EndGroup();

			Group(page, "Pipe", 8, 250, 270);
			txtPipeName = Row(new TextBox(), "txtPipeName", "Name");
			chkIsServerPipe = Check("chkIsServerPipe", "Server");
			chkReconnectPipe = Check("chkReconnectPipe", "Reconnect");
			nudPipeReconnectRetries = Row(Num("nudPipeReconnectRetries", 0, int.MaxValue), "Retries");
			EndGroup();

			Group(page, "Network", 290, 60, 278);
			cmbNetProtocol = Row(Combo("cmbNetProtocol", ComboBoxStyle.DropDownList), "Protocol");
			for (int i = 0; i < (int)Config.TNETPROTOCOL.NETPROTOCOLS; i++) cmbNetProtocol.Items.Add((Config.TNETPROTOCOL)i);
			txtNetRemoteIp = Row(new TextBox(), "txtNetRemoteIp", "Remote IP");
			nudNetRemotePort = Row(Num("nudNetRemotePort", 0, 65535), "Remote port");
			nudNetLocalPort = Row(Num("nudNetLocalPort", 0, 65535), "Local port");
			chkIsServer = Check("chkIsServer", "Server");
			chkReconnect = Check("chkReconnect", "Reconnect");
			nudReconnectRetries = Row(Num("nudReconnectRetries", 0, int.MaxValue), "Retries");
			EndGroup();

			// Terminal: new lines, log file, code page and display, sending.
			page = new TabPage("Terminal");
			tabs.TabPages.Add(page);
			Group(page, "Receive", 8, 6, 270);
			cmbNewLineRx = Row(NewLineCombo("cmbNewLineRx"), "New line");
			nudCustomNewLineRx = Row(Num("nudCustomNewLineRx", 0, 255), "Custom code");
			chkRxNewLineTimeout = Check("chkRxNewLineTimeout", "New line on timeout");
			chkRxOneLine = Check("chkRxOneLine", "One line");
			chkRxTimeOut = Check("chkRxTimeOut", "Timeout");
			nudRxMaxChars = Row(Num("nudRxMaxChars", 0, int.MaxValue), "Max chars");
			EndGroup();

			Group(page, "Log file", 8, 190, 270);
			txtLogFile = Row(new TextBox(), "txtLogFile", "File");
			nudLogSplitSize = Row(Num("nudLogSplitSize", 0, int.MaxValue), "Split size");
			chkStartUpLogEnable = Check("chkStartUpLogEnable", "Log from start-up");
			EndGroup();

			Group(page, "Send", 8, 298, 270);
			nudSendInterval = Row(Num("nudSendInterval", 0, int.MaxValue), "Interval (ms)");
			nudSendCounter = Row(Num("nudSendCounter", 0, int.MaxValue), "Counter");
			chkWaitAnswer = Check("chkWaitAnswer", "Wait answer");
			nudWaitInterval = Row(Num("nudWaitInterval", 0, int.MaxValue), "Wait (ms)");
			EndGroup();

			Group(page, "Transmit", 290, 6, 278);
			cmbNewLineTx = Row(NewLineCombo("cmbNewLineTx"), "New line");
			nudCustomNewLineTx = Row(Num("nudCustomNewLineTx", 0, 255), "Custom code");
			chkTxNewLineNoTerm = Check("chkTxNewLineNoTerm", "No terminator");
			chkTxOneLine = Check("chkTxOneLine", "One line");
			EndGroup();

			Group(page, "Display", 290, 140, 278);
			cmbCodepage = Row(Combo("cmbCodepage", ComboBoxStyle.DropDownList), "Code page");
			cmbCodepage.Items.AddRange(Config.CODEPAGE);
			cmbDispChars = Row(Combo("cmbDispChars", ComboBoxStyle.DropDownList), "Characters");
			foreach (Config.TDISPCHARS disp in Enum.GetValues(typeof(Config.TDISPCHARS))) cmbDispChars.Items.Add(disp);
			nudDispCharsBelowEqual = Row(Num("nudDispCharsBelowEqual", -1, 255), "Below or equal");
			chkRxTxSplit = Check("chkRxTxSplit", "Split Rx / Tx");
			EndGroup();

			// Script: the last script and the saved commands, one a line.
			page = new TabPage("Script");
			tabs.TabPages.Add(page);
			Group(page, "Script", 8, 6, 560);
			txtLastScript = Row(new TextBox(), "txtLastScript", "File");
			txtLastScript.Width = 340;
			btnEditScript = Add(new Button(), "btnEditScript", "Edit...", 460, 18, 80);
			btnEditScript.Enabled = !string.IsNullOrEmpty(_EditorPath);
			btnEditScript.Click += btnEditScript_Click;
			chkScriptAutoRun = Check("chkScriptAutoRun", "Run at start-up");
			EndGroup();
			Label label = new Label();
			label.Text = "Saved commands";
			label.SetBounds(8, 96, 200, 20);
			page.Controls.Add(label);
			txtSavedCommands = new TextBox();
			txtSavedCommands.Name = "txtSavedCommands";
			txtSavedCommands.Multiline = true;
			txtSavedCommands.AcceptsReturn = true;
			txtSavedCommands.ScrollBars = ScrollBars.Both;
			txtSavedCommands.WordWrap = false;
			txtSavedCommands.SetBounds(8, 118, 560, 310);
			page.Controls.Add(txtSavedCommands);

			btnOK = new Button();
			btnOK.Name = "btnOK";
			btnOK.Text = "OK";
			btnOK.DialogResult = DialogResult.OK;
			btnOK.SetBounds(424, 486, 80, 26);
			Controls.Add(btnOK);
			btnCancel = new Button();
			btnCancel.Name = "btnCancel";
			btnCancel.Text = "Cancel";
			btnCancel.DialogResult = DialogResult.Cancel;
			btnCancel.SetBounds(512, 486, 80, 26);
			Controls.Add(btnCancel);
			AcceptButton = btnOK;
			CancelButton = btnCancel;
		}

		private void ShowConfig(Config c)
		{
			// With an unknown ComType no button is checked, and ReadConfig then keeps the old
			// type.
			rbSerial.Checked = c.ComType == Config.TCOMTYPE.COM_SERIAL;
			rbNet.Checked = c.ComType == Config.TCOMTYPE.COM_NET;
			rbPipe.Checked = c.ComType == Config.TCOMTYPE.COM_PIPE;
			cmbPortName.Text = c.PortName ?? "";
			cmbBaudRate.Text = c.PortBaudRate.ToString();
			// The list items are TPARITY objects, not Parity values, so the item whose Value
			// matches is searched for. If none matches, the list stays unselected.
			foreach (Config.TPARITY p in Config.PARITY) if (p.Value == c.PortParity) cmbParity.SelectedItem = p;
			// Selection works because the boxed int equals the boxed int item added from DATABITS.
			// A value not in that table leaves no selection.
			cmbDataBits.SelectedItem = c.PortDataBits;
			foreach (Config.TSTOP s in Config.STOPBITS) if (s.Value == c.PortStopBits) cmbStopBits.SelectedItem = s;
			foreach (Config.THANDSHAKE h in Config.HANDSHAKE) if (h.Value == c.PortHandshake) cmbHandshake.SelectedItem = h;

			cmbNetProtocol.SelectedItem = c.NetProtocol;
			txtNetRemoteIp.Text = c.NetRemoteIp ?? "";
			Put(nudNetRemotePort, c.NetRemotePort);
			Put(nudNetLocalPort, c.NetLocalPort);
			chkIsServer.Checked = c.IsServer;
			chkReconnect.Checked = c.Reconnect;
			Put(nudReconnectRetries, c.ReconnectRetries);

			txtPipeName.Text = c.PipeName ?? "";
			chkIsServerPipe.Checked = c.IsServerPipe;
			chkReconnectPipe.Checked = c.ReconnectPipe;
			Put(nudPipeReconnectRetries, c.PipeReconnectRetris);

			// Setting this fires cmbNewLine_SelectedIndexChanged, which enables the custom code
			// box only for CUSTOM.
			cmbNewLineRx.SelectedItem = c.NewLineRx;
			Put(nudCustomNewLineRx, c.CustomNewLineRx);
			chkRxNewLineTimeout.Checked = c.RxNewLineTimeout;
			chkRxOneLine.Checked = c.RxOneLine;
			chkRxTimeOut.Checked = c.RxTimeOut;
			Put(nudRxMaxChars, c.RxMaxChars);
			cmbNewLineTx.SelectedItem = c.NewLineTx;
			Put(nudCustomNewLineTx, c.CustomNewLineTx);
			chkTxNewLineNoTerm.Checked = c.TxNewLineNoTerm;
			chkTxOneLine.Checked = c.TxOneLine;

			txtLogFile.Text = c.LogFile ?? "";
			Put(nudLogSplitSize, c.LogSplitSize);
			chkStartUpLogEnable.Checked = c.StartUpLogEnable;
			foreach (Config.TCODEPAGE cp in Config.CODEPAGE) if (cp.Number == c.Codepage) cmbCodepage.SelectedItem = cp;
			cmbDispChars.SelectedItem = c.DispChars;
			Put(nudDispCharsBelowEqual, c.DispCharsBelowEqual);
			chkRxTxSplit.Checked = c.RxTxSplit;
			Put(nudSendInterval, c.SendInterval);
			Put(nudSendCounter, c.SendCounter);
			chkWaitAnswer.Checked = c.WaitAnswer;
			Put(nudWaitInterval, c.WaitInterval);

			txtLastScript.Text = c.LastScript ?? "";
			chkScriptAutoRun.Checked = c.ScriptAutoRun;
			txtSavedCommands.Lines = c.SavedCommands.ToArray();
		}

		/// <summary>
		/// A list with no selection, or a baud rate that is not a number, keeps the value it had.
		/// </summary>
		private void ReadConfig(Config c)
		{
			// If no button is checked, ComType keeps its value.
			if (rbSerial.Checked) c.ComType = Config.TCOMTYPE.COM_SERIAL;
			else if (rbNet.Checked) c.ComType = Config.TCOMTYPE.COM_NET;
			else if (rbPipe.Checked) c.ComType = Config.TCOMTYPE.COM_PIPE;
			// The port list is a DropDown, so any typed name is taken, even one not in
			// AvailableSerialPorts.
			c.PortName = cmbPortName.Text;
			int baud;
			// The baud rate box is editable. For example, "abc" fails TryParse and the old rate
			// stays.
			if (Int32.TryParse(cmbBaudRate.Text, out baud)) c.PortBaudRate = baud;
			if (cmbParity.SelectedItem != null) c.PortParity = ((Config.TPARITY)cmbParity.SelectedItem).Value;
			if (cmbDataBits.SelectedItem != null) c.PortDataBits = (int)cmbDataBits.SelectedItem;
			if (cmbStopBits.SelectedItem != null) c.PortStopBits = ((Config.TSTOP)cmbStopBits.SelectedItem).Value;
			if (cmbHandshake.SelectedItem != null) c.PortHandshake = ((Config.THANDSHAKE)cmbHandshake.SelectedItem).Value;

			if (cmbNetProtocol.SelectedItem != null) c.NetProtocol = (Config.TNETPROTOCOL)cmbNetProtocol.SelectedItem;
			c.NetRemoteIp = txtNetRemoteIp.Text;
			// The control ranges keep every value within int, so the decimal cast cannot overflow.
			c.NetRemotePort = (int)nudNetRemotePort.Value;
			c.NetLocalPort = (int)nudNetLocalPort.Value;
			c.IsServer = chkIsServer.Checked;
			c.Reconnect = chkReconnect.Checked;
			c.ReconnectRetries = (int)nudReconnectRetries.Value;

			c.PipeName = txtPipeName.Text;
			c.IsServerPipe = chkIsServerPipe.Checked;
			c.ReconnectPipe = chkReconnectPipe.Checked;
			c.PipeReconnectRetris = (int)nudPipeReconnectRetries.Value;

			if (cmbNewLineRx.SelectedItem != null) c.NewLineRx = (Config.TNEWLINE)cmbNewLineRx.SelectedItem;
			c.CustomNewLineRx = (int)nudCustomNewLineRx.Value;
			c.RxNewLineTimeout = chkRxNewLineTimeout.Checked;
			c.RxOneLine = chkRxOneLine.Checked;
			c.RxTimeOut = chkRxTimeOut.Checked;
			c.RxMaxChars = (int)nudRxMaxChars.Value;
			if (cmbNewLineTx.SelectedItem != null) c.NewLineTx = (Config.TNEWLINE)cmbNewLineTx.SelectedItem;
			c.CustomNewLineTx = (int)nudCustomNewLineTx.Value;
			c.TxNewLineNoTerm = chkTxNewLineNoTerm.Checked;
			c.TxOneLine = chkTxOneLine.Checked;

			c.LogFile = txtLogFile.Text;
			c.LogSplitSize = (int)nudLogSplitSize.Value;
			c.StartUpLogEnable = chkStartUpLogEnable.Checked;
			if (cmbCodepage.SelectedItem != null) c.Codepage = ((Config.TCODEPAGE)cmbCodepage.SelectedItem).Number;
			if (cmbDispChars.SelectedItem != null) c.DispChars = (Config.TDISPCHARS)cmbDispChars.SelectedItem;
			c.DispCharsBelowEqual = (int)nudDispCharsBelowEqual.Value;
			c.RxTxSplit = chkRxTxSplit.Checked;
			c.SendInterval = (int)nudSendInterval.Value;
			c.SendCounter = (int)nudSendCounter.Value;
			c.WaitAnswer = chkWaitAnswer.Checked;
			c.WaitInterval = (int)nudWaitInterval.Value;

			c.LastScript = txtLastScript.Text;
			c.ScriptAutoRun = chkScriptAutoRun.Checked;
			// A new list replaces the old one, and blank lines are dropped. For example, lines
			// "PING", "", "W" give PING, W.
			c.SavedCommands = new List<string>();
			foreach (string line in txtSavedCommands.Lines) if (line.Length > 0) c.SavedCommands.Add(line);
		}

		private void btnEditScript_Click(object sender, EventArgs e)
		{
			try
			{
				// The script path is wrapped in quotes so that a path with spaces reaches the
				// editor as one argument.
				Process.Start(_EditorPath, "\"" + txtLastScript.Text + "\"");
			}
			catch (Exception ex)
			{
				// A failure to start the editor is shown in a message box, and the dialog stays
				// open.
				MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
		}

		/// <summary>
		/// Both new line lists share this handler, so it recomputes both boxes. A null selection is
		/// not CUSTOM and disables the box.
		/// </summary>
		private void cmbNewLine_SelectedIndexChanged(object sender, EventArgs e)
		{
			nudCustomNewLineRx.Enabled = Config.TNEWLINE.CUSTOM.Equals(cmbNewLineRx.SelectedItem);
			nudCustomNewLineTx.Enabled = Config.TNEWLINE.CUSTOM.Equals(cmbNewLineTx.SelectedItem);
		}

		private void Group(Control parent, string text, int x, int y, int width)
		{
			_Group = new GroupBox();
			_Group.Text = text;
			// Height 40 is only a starting size until EndGroup replaces it.
			_Group.SetBounds(x, y, width, 40);
			parent.Controls.Add(_Group);
			// Starting at 20 leaves room for the group caption.
			_Y = 20;
		}

		private void EndGroup()
		{
			// Example: the serial group has six rows, so 20 + 6 × 26 = 176 and the height is 182.
			// At top 60 it ends at 242, just above the pipe group at 250.
			_Group.Height = _Y + 6;
		}

		private T Add<T>(T control, string name, string text, int x, int y, int width) where T : Control
		{
			control.Name = name;
			control.Text = text;
			// Keeps the control's own default height.
			control.SetBounds(x, y, width, control.Height);
			_Group.Controls.Add(control);
			return control;
		}

		/// <summary>
		/// A labelled row of the current group.
		/// </summary>
		private T Row<T>(T control, string label) where T : Control
		{
			Label l = new Label();
			l.Text = label;
			// The label is set 3 pixels lower so that its text lines up with the control beside
			// it.
			l.SetBounds(8, _Y + 3, 100, 20);
			_Group.Controls.Add(l);
			// The control runs from x 110 to 10 pixels before the group's right edge.
			control.SetBounds(110, _Y, _Group.Width - 120, control.Height);
			_Group.Controls.Add(control);
			_Y += 26;
			return control;
		}

		private T Row<T>(T control, string name, string label) where T : Control
		{
			// Used for controls that are not named by Combo or Num.
			control.Name = name;
			return Row(control, label);
		}

		private CheckBox Check(string name, string text)
		{
			// The check box spans the group's width less 8-pixel margins, and it moves _Y by 24
			// instead of the 26 used for a row.
			CheckBox chk = Add(new CheckBox(), name, text, 8, _Y, _Group.Width - 16);
			_Y += 24;
			return chk;
		}

		private static ComboBox Combo(string name, ComboBoxStyle style)
		{
			ComboBox cmb = new ComboBox();
			cmb.Name = name;
			cmb.DropDownStyle = style;
			return cmb;
		}

		/// <summary>
		/// The new line choices, without TERMINATORS (the count).
		/// </summary>
		private ComboBox NewLineCombo(string name)
		{
			ComboBox cmb = Combo(name, ComboBoxStyle.DropDownList);
			for (int i = 0; i < (int)Config.TNEWLINE.TERMINATORS; i++) cmb.Items.Add((Config.TNEWLINE)i);
			// Hooking the handler here covers both the Rx and Tx lists.
			cmb.SelectedIndexChanged += cmbNewLine_SelectedIndexChanged;
			return cmb;
		}

		private static NumericUpDown Num(string name, int min, int max)
		{
			NumericUpDown nud = new NumericUpDown();
			nud.Name = name;
			nud.Minimum = min;
			nud.Maximum = max;
			return nud;
		}

		/// <summary>
		/// A value outside the control's range is shown at the nearest end of the range.
		/// </summary>
		private static void Put(NumericUpDown nud, int value)
		{
			// Example: nudDispCharsBelowEqual allows -1 to 255, so 300 is shown as 255, and OK
			// then writes 255 back.
			nud.Value = Math.Max(nud.Minimum, Math.Min(nud.Maximum, value));
		}
	}
}
