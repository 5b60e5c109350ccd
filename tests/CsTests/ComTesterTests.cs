/*
 * xUnit tests check that Config keeps its settings through saving and loading, falls back to
 * defaults for a missing or malformed file, and describes serial, network and pipe connections.
 * They also drive the real dialog through Config.Configure. Each test gets its own temporary
 * directory from TempFile. The Configure helper uses a WinForms timer that ticks inside the modal
 * dialog's message loop. The timer finds the shown FConfig, lets the test edit it and press OK or
 * Cancel, and Configure then returns on the test thread.
 */
using System;
using System.IO;
using System.IO.Ports;
using System.Windows.Forms;
using ComTester;
using Xunit;

namespace CsTests
{
	public class ComTesterTests
	{
		private static string TempFile()
		{
			// The "N" GUID format gives 32 hex digits without dashes, so each call gets a fresh
			// directory.
			string dir = Path.Combine(Path.GetTempPath(), "comtester_" + Guid.NewGuid().ToString("N"));
			// Only the directory is created; the file does not exist until something saves it.
			Directory.CreateDirectory(dir);
			return Path.Combine(dir, "ComTester.xml");
		}

		private static T Find<T>(Form form, string name) where T : Control
		{
			// The search runs through all nested children, because the controls sit inside tab
			// pages and groups. If no control has the name, the index throws.
			return (T)form.Controls.Find(name, true)[0];
		}

		/// <summary>
		/// Runs Configure as the program does; once the dialog is open, act fills it and presses a
		/// button. A failure inside act cancels the dialog and is thrown afterwards.
		/// </summary>
		private static void Configure(Config config, Action<Form> act)
		{
			Exception error = null;
			Timer timer = new Timer();
			timer.Interval = 100;
			timer.Tick += (s, e) =>
			{
				foreach (Form form in Application.OpenForms)
				{
					// The Visible check waits until ShowDialog has actually shown the form.
					if (!(form is FConfig) || !form.Visible) continue;
					// The timer is stopped before act, so act runs only once even if it is slow.
					timer.Stop();
					try { act(form); }
					catch (Exception ex) { error = ex; form.DialogResult = DialogResult.Cancel; }
					return;
				}
			};
			timer.Start();
			config.Configure(null, "");
			timer.Dispose();
			// The failure is raised only after the dialog has closed and Configure has returned.
			if (error != null) throw error;
		}

		[Fact]
		public void SaveConfig_LoadConfig_RoundTripKeepsSettingsAndCommands()
		{
			string file = TempFile();
			Config c = new Config();
			c.ComType = Config.TCOMTYPE.COM_SERIAL;
			c.PortName = "COM7";
			c.PortBaudRate = 115200;
			c.PortParity = Parity.Even;
			c.PortDataBits = 7;
			c.PortStopBits = StopBits.Two;
			c.PortHandshake = Handshake.RequestToSend;
			c.NetProtocol = Config.TNETPROTOCOL.UDP;
			c.PipeReconnectRetris = 5;
			c.NewLineRx = Config.TNEWLINE.CUSTOM;
			c.CustomNewLineRx = 3;
			c.SendInterval = 250;
			c.Codepage = 1251;
			c.DispCharsBelowEqual = 31;
			c.StoreCommand("A");
			c.StoreCommand("B");
			// Storing A again is expected to leave A, B rather than a third entry.
			c.StoreCommand("A");

			Assert.True(c.SaveConfig(file));
			Config l = Config.LoadConfig(file);

			Assert.Equal(file, l.ConfigurationFile);
			// Even parity gives E, then 7 data bits and 2 stop bits, and RequestToSend gives HW.
			Assert.Equal("COM7,115200,E72,HW", l.ComDescription());
			Assert.Equal(Config.TNETPROTOCOL.UDP, l.NetProtocol);
			Assert.Equal(5, l.PipeReconnectRetris);
			Assert.Equal(Config.TNEWLINE.CUSTOM, l.NewLineRx);
			Assert.Equal(3, l.CustomNewLineRx);
			Assert.Equal(250, l.SendInterval);
			Assert.Equal(1251, l.Codepage);
			Assert.Equal(31, l.DispCharsBelowEqual);
			Assert.Equal(new[] { "A", "B" }, l.SavedCommands);
		}

		[Theory]
		[InlineData(false)]
		[InlineData(true)]
		public void LoadConfig_MissingOrBrokenFile_GivesDefaults(bool broken)
		{
			string file = TempFile();
			// The XML is cut off inside PipeName, so it cannot be parsed.
			if (broken) File.WriteAllText(file, "<Config><ComType>COM_PIPE</ComType><PipeName>x");

			Config c = Config.LoadConfig(file);

			Assert.Equal(file, c.ConfigurationFile);
			Assert.Equal(new Config().ComDescription(), c.ComDescription());
			Assert.Null(c.PipeName);
			Assert.Equal(Config.TNEWLINE.CRLF, c.NewLineRx);
			Assert.Equal(Config.DEFAULT_SEND_INTERVAL, c.SendInterval);
			Assert.Equal(Config.DEFAULT_CODEPAGE, c.Codepage);
			Assert.Empty(c.SavedCommands);
		}

		[Fact]
		public void ComDescription_SerialNetworkAndPipe()
		{
			Config c = new Config();
			c.ComType = Config.TCOMTYPE.COM_SERIAL;
			c.PortName = "COM3";
			c.PortBaudRate = 115200;
			c.PortParity = Parity.Even;
			c.PortDataBits = 7;
			c.PortStopBits = StopBits.OnePointFive;
			c.PortHandshake = Handshake.RequestToSendXOnXOff;
			// Stop bits 1.5 are written as "1.5", and RequestToSendXOnXOff as HW/SW.
			Assert.Equal("COM3,115200,E71.5,HW/SW", c.ComDescription());

			c.ComType = Config.TCOMTYPE.COM_NET;
			c.NetProtocol = Config.TNETPROTOCOL.TCP;
			c.NetRemoteIp = "127.0.0.1";
			c.NetRemotePort = 3000;
			c.NetLocalPort = 5000;
			Assert.Equal("TCP 127.0.0.1:3000", c.ComDescription());
			c.NetProtocol = Config.TNETPROTOCOL.UDP;
			c.IsServer = true;
			// As a UDP server the description shows the local port, 5000, instead of the remote
			// address.
			Assert.Equal("UDP (server) port 5000", c.ComDescription());

			c.ComType = Config.TCOMTYPE.COM_PIPE;
			c.PipeName = "LabPipe";
			Assert.Equal("Pipe: LabPipe", c.ComDescription());
		}

		[Fact]
		public void Configure_Ok_WritesFieldsBackAndSaves()
		{
			string file = TempFile();
			Config c = Config.LoadConfig(file);
			c.ComType = Config.TCOMTYPE.COM_NET;
			c.CustomNewLineRx = 3;
			c.StoreCommand("PING");

			Configure(c, form =>
			{
				Find<RadioButton>(form, "rbPipe").Checked = true;
				Find<TextBox>(form, "txtPipeName").Text = "LabPipe";
				// The assertions tie index 2 to Even and, below, codepage index 1 to 1251, so they
				// depend on the order of Config.PARITY and Config.CODEPAGE.
				Find<ComboBox>(form, "cmbParity").SelectedIndex = 2;
				Find<ComboBox>(form, "cmbNewLineTx").SelectedItem = Config.TNEWLINE.LF;
				Find<NumericUpDown>(form, "nudSendInterval").Value = 250;
				Find<ComboBox>(form, "cmbCodepage").SelectedIndex = 1;
				Find<TextBox>(form, "txtSavedCommands").Lines = new[] { "PING", "", "W" };
				Find<Button>(form, "btnOK").PerformClick();
			});

			Assert.Equal("Pipe: LabPipe", c.ComDescription());
			Assert.Equal(Parity.Even, c.PortParity);
			Assert.Equal(Config.TNEWLINE.LF, c.NewLineTx);
			Assert.Equal(250, c.SendInterval);
			Assert.Equal(1251, c.Codepage);
			// The custom code box is disabled because NewLineRx is not CUSTOM, but ReadConfig
			// still writes its value, 3, back unchanged.
			Assert.Equal(3, c.CustomNewLineRx);
			Assert.Equal(new[] { "PING", "W" }, c.SavedCommands);
			// Reloading from the file shows that OK also saved it.
			Config saved = Config.LoadConfig(file);
			Assert.Equal("Pipe: LabPipe", saved.ComDescription());
			Assert.Equal(250, saved.SendInterval);
		}

		[Fact]
		public void Configure_Cancel_LeavesConfigurationAndFileUnchanged()
		{
			string file = TempFile();
			Config c = Config.LoadConfig(file);
			c.ComType = Config.TCOMTYPE.COM_NET;
			c.NetRemoteIp = "127.0.0.1";
			c.NetRemotePort = 3000;
			c.StoreCommand("PING");

			Configure(c, form =>
			{
				Find<RadioButton>(form, "rbPipe").Checked = true;
				Find<TextBox>(form, "txtPipeName").Text = "LabPipe";
				Find<NumericUpDown>(form, "nudSendInterval").Value = 250;
				Find<TextBox>(form, "txtSavedCommands").Text = "";
				Find<Button>(form, "btnCancel").PerformClick();
			});

			Assert.Equal("TCP 127.0.0.1:3000", c.ComDescription());
			Assert.Null(c.PipeName);
			Assert.Equal(Config.DEFAULT_SEND_INTERVAL, c.SendInterval);
			Assert.Equal(new[] { "PING" }, c.SavedCommands);
			// TempFile made only the directory, so a missing file proves that Cancel saved
			// nothing.
			Assert.False(File.Exists(file));
		}
	}
}
