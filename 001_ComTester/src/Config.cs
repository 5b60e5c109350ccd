/*
 * Holds the connection, terminator, logging, display and send settings, and stores them as XML
 * through XmlSerializer. The connection is a serial port, a TCP/UDP socket or a named pipe.
 * LoadConfig deserializes a file, or falls back to a freshly constructed instance whose
 * constructor looks for serial ports and otherwise picks a local TCP client. SaveConfig, Clone and
 * CopyTo move the settings to a file, a new object or an existing object. Configure hands the
 * instance to an edit form and saves it when the form confirms. ComDescription and StoreCommand
 * build a one-line link summary and a most-recent-first command history.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using System.IO.Ports;
using System.Collections.Generic;
using System.Windows.Forms;

namespace ComTester
{
	public class Config
	{
		/// <summary>
		/// In each of the first three enums, the last member's value equals the number of members
		/// before it (COM_TYPES = 3, NETPROTOCOLS = 2, TERMINATORS = 5).
		/// </summary>
		public enum TCOMTYPE { COM_SERIAL, COM_NET, COM_PIPE, COM_TYPES }
		public enum TNETPROTOCOL { TCP, UDP, NETPROTOCOLS }
		public enum TNEWLINE { NONE, CR, LF, CRLF, CUSTOM, TERMINATORS }
		public enum TDISPCHARS { NORMAL, DECIMAL, HEX }

		/// <summary>
		/// The path is kept out of the XML, so LoadConfig and SaveConfig set it themselves after
		/// reading or before writing.
		/// </summary>
		[XmlIgnore]private string _ConfigurationFile;
		[XmlIgnore]public string ConfigurationFile { get { return _ConfigurationFile; } set { _ConfigurationFile = value; } }

		private TCOMTYPE _ComType;
		public TCOMTYPE ComType { get { return _ComType; } set { _ComType = value; } }

		private string _PortName;
		public string PortName { get { return _PortName; } set { _PortName = value; } }

		/// <summary>
		/// Offered choices only: the PortBaudRate setter accepts any integer, and the constructor's
		/// serial default of 9600 is one of these entries.
		/// </summary>
		public static int[] BAUD_RATE = { 300, 600, 1200, 2400, 4800, 9600, 19200, 38400, 57600, 115200, 128000, 153600, 230400, 256000, 460800, 921600 };
		private int _PortBaudRate;
		public int PortBaudRate { get { return _PortBaudRate; } set { _PortBaudRate = value; } }

		private Parity _PortParity;
		public Parity PortParity { get { return _PortParity; } set { _PortParity = value; } }
		/// <summary>
		/// Pairs a display label with a Parity value; ToString returns the label, so an element
		/// shows as its name wherever it is turned into text.
		/// </summary>
		public class TPARITY
		{
			public string Name;
			public Parity Value;
			public TPARITY(string name, Parity value)
			{
				Name = name;
				Value = value;
			}

			public override string ToString()
			{
				return Name;
			}
		}
		public static TPARITY[] PARITY = { new TPARITY("None", Parity.None), new TPARITY("Odd", Parity.Odd), new TPARITY("Even", Parity.Even), new TPARITY("Mark", Parity.Mark), new TPARITY("Space", Parity.Space) };

		/// <summary>
		/// Listed from 9 down to 5; the constructor's serial default of 8 is the second entry.
		/// </summary>
		public static int[] DATABITS = { 9, 8, 7, 6, 5 };
		private int _PortDataBits;
		public int PortDataBits { get { return _PortDataBits; } set { _PortDataBits = value; } }

		private StopBits _PortStopBits;
		public StopBits PortStopBits { get { return _PortStopBits; } set { _PortStopBits = value; } }
		public class TSTOP
		{
			public string Name;
			public StopBits Value;
			public TSTOP(string name, StopBits value)
			{
				Name = name;
				Value = value;
			}
			public override string ToString()
			{
				return Name;
			}
		}
		/// <summary>
		/// StopBits.None is included here, and ComDescription renders it as "0".
		/// </summary>
		public static TSTOP[] STOPBITS = { new TSTOP("None", StopBits.None), new TSTOP("1", StopBits.One), new TSTOP("1.5", StopBits.OnePointFive), new TSTOP("2", StopBits.Two) };

		private Handshake _PortHandshake;
		public class THANDSHAKE
		{
			public string Name;
			public Handshake Value;
			public THANDSHAKE(string name, Handshake value)
			{
				Name = name;
				Value = value;
			}
			public override string ToString()
			{
				return Name;
			}
		}
		public static THANDSHAKE[] HANDSHAKE = { new THANDSHAKE("None", Handshake.None), new THANDSHAKE("Hardware (RTS/CTS)", Handshake.RequestToSend), new THANDSHAKE("Software (XON/XOFF)", Handshake.XOnXOff), new THANDSHAKE("Mixed hw/sw", Handshake.RequestToSendXOnXOff) };
		public Handshake PortHandshake { get { return _PortHandshake; } set { _PortHandshake = value; } }

		private string _NetRemoteIp;
		public string NetRemoteIp { get { return _NetRemoteIp; } set { _NetRemoteIp = value; } }

		private int _NetRemotePort;
		public int NetRemotePort { get { return _NetRemotePort; } set { _NetRemotePort = value; } }

		private int _NetLocalPort;
		public int NetLocalPort { get { return _NetLocalPort; } set { _NetLocalPort = value; } }

		private bool _IsServer;
		public bool IsServer { get { return _IsServer; } set { _IsServer = value; } }

		private bool _Reconnect;
		public bool Reconnect { get { return _Reconnect; } set { _Reconnect = value; } }

		private int _ReconnectRetries;
		public int ReconnectRetries { get { return _ReconnectRetries; } set { _ReconnectRetries = value; } }

		private TNETPROTOCOL _NetProtocol;
		public TNETPROTOCOL NetProtocol { get { return _NetProtocol; } set { _NetProtocol = value; } }

		private string _PipeName;
		public string PipeName { get { return _PipeName; } set { _PipeName = value; } }

		private bool _IsServerPipe;
		public bool IsServerPipe { get { return _IsServerPipe; } set{ _IsServerPipe = value; } }

		private bool _ReconnectPipe;
		public bool ReconnectPipe { get { return _ReconnectPipe; } set { _ReconnectPipe = value; } }

		private int _PipeReconnectRetries;
		/// <summary>
		/// XmlSerializer names the element after the public property, so saved files use this exact
		/// spelling; renaming the property would stop existing files from loading the retry count.
		/// </summary>
		public int PipeReconnectRetris { get { return _PipeReconnectRetries; } set { _PipeReconnectRetries = value; } }

		private TNEWLINE _NewLineRx;
		public TNEWLINE NewLineRx { get { return _NewLineRx; } set { _NewLineRx = value; } }

		private int _CustomNewLineRx;
		public int CustomNewLineRx { get { return _CustomNewLineRx; } set { _CustomNewLineRx = value; } }

		private bool _RxNewLineTimeout;
		public bool RxNewLineTimeout { get { return _RxNewLineTimeout; } set { _RxNewLineTimeout = value; } }

		private TNEWLINE _NewLineTx;
		public TNEWLINE NewLineTx { get { return _NewLineTx; } set { _NewLineTx = value; } }

		private int _CustomNewLineTx;
		public int CustomNewLineTx { get { return _CustomNewLineTx; } set { _CustomNewLineTx = value; } }

		private bool _TxNewLineNoTerm;
		public bool TxNewLineNoTerm { get { return _TxNewLineNoTerm; } set { _TxNewLineNoTerm = value; } }

		private string _LastScript;
		public string LastScript { get { return _LastScript; } set { _LastScript = value; } }

		private bool _ScriptAutoRun;
		public bool ScriptAutoRun { get { return _ScriptAutoRun; } set { _ScriptAutoRun = value; } }

		private List<string> _SavedCommands;
		public List<string> SavedCommands { get { return _SavedCommands; } set { _SavedCommands = value; } }

		private string _LogFile;
		public string LogFile { get { return _LogFile; } set { _LogFile = value; } }

		public static int LOGSPLIT_DECIMALS = 2;
		private int _LogSplitSize;
		public int LogSplitSize { get { return _LogSplitSize; } set { _LogSplitSize = value; } }

		public static int DEFAULT_SEND_INTERVAL = 100;
		/// <summary>
		/// XmlSerializer builds objects through the parameterless constructor, so this initializer
		/// also applies to loaded files that lack the element.
		/// </summary>
		private int _SendInterval = DEFAULT_SEND_INTERVAL;
		public int SendInterval { get { return _SendInterval; } set { _SendInterval = value; } }

		public class TCODEPAGE
		{
			public int Number;
			public string Description;
			public TCODEPAGE(int number, string description)
			{
				Number = number;
				Description = description;
			}

			public override string ToString()
			{
				return Description;
			}
		}
		/// <summary>
		/// DEFAULT_CODEPAGE (1252) matches the third entry; Codepage itself is not restricted to
		/// this list.
		/// </summary>
		public static TCODEPAGE[] CODEPAGE = { new TCODEPAGE(1250, "1250 Central Europe"), new TCODEPAGE(1251, "1251 Cyrillic"), new TCODEPAGE(1252, "1252 Latin 1"), new TCODEPAGE(1253, "1253 Greek"), new TCODEPAGE(1254, "1254 Turkish"), new TCODEPAGE(1255, "1255 Hebrew"), new TCODEPAGE(1256, "1256 Arabic"), new TCODEPAGE(1257, "1257 Baltic"), new TCODEPAGE(1258, "1258 Vietnam"), new TCODEPAGE(874, "874 Thai"), new TCODEPAGE(932, "932 Japanese"), new TCODEPAGE(936, "936 Simplified Chinese"), new TCODEPAGE(949, "949 korean"), new TCODEPAGE(850, "850 OEM"), new TCODEPAGE(437, "437 OEM") };
		public static int DEFAULT_CODEPAGE = 1252;
		private int _Codepage = DEFAULT_CODEPAGE;
		public int Codepage { get { return _Codepage; } set { _Codepage = value; } }

		private bool _StartUpLogEnable;
		public bool StartUpLogEnable { get { return _StartUpLogEnable; } set { _StartUpLogEnable = value; } }

		private bool _RxTxSplit;
		public bool RxTxSplit { get { return _RxTxSplit; } set { _RxTxSplit = value; } }

		private bool _WaitAnswer;
		public bool WaitAnswer { get { return _WaitAnswer; } set { _WaitAnswer = value; } }

		private int _WaitInterval;
		public int WaitInterval { get { return _WaitInterval; } set { _WaitInterval = value; } }

		private int _SendCounter;
		public int SendCounter { get { return _SendCounter; } set { _SendCounter = value; } }

		private TDISPCHARS _DispChars;
		private int _DispCharsBelowEqual = -1;
		public TDISPCHARS DispChars { get { return _DispChars; } set { _DispChars = value; } }
		public int DispCharsBelowEqual { get { return _DispCharsBelowEqual; } set { _DispCharsBelowEqual = value; } }

		private bool _RxOneLine;
		private bool _TxOneLine;
		public bool RxOneLine { get { return _RxOneLine; } set { _RxOneLine = value; } }
		public bool TxOneLine { get { return _TxOneLine; } set { _TxOneLine = value; } }

		private bool _RxTimeOut;
		public bool RxTimeOut { get { return _RxTimeOut; } set { _RxTimeOut = value; } }

		public static int DEFAULT_MAX_CHARS = 1500;
		private int _RxMaxChars = DEFAULT_MAX_CHARS;
		public int RxMaxChars { get { return _RxMaxChars; } set { _RxMaxChars = value; } }

		/// <summary>
		/// Deserialization also runs this constructor, so every LoadConfig and Clone enumerates
		/// serial ports and may show the error box below. Values found in the XML then overwrite
		/// these defaults.
		/// </summary>
		public Config()
		{
			try
			{
				// The list comes back sorted, with COM ports numerically ordered first, so the
				// default port is the lowest-numbered COM port.
				List<string> serial_ports = Config.AvailableSerialPorts();
				if (serial_ports.Count > 0)
				{
					_ComType = TCOMTYPE.COM_SERIAL;
					_PortName = serial_ports[0];
					_PortBaudRate = 9600;
					_PortParity = Parity.None;
					_PortDataBits = 8;
					_PortStopBits = StopBits.One;
					_PortHandshake = Handshake.None;
					// Network fields are blanked here. The network branch below leaves PortName
					// null, and baud rate and data bits at 0 (the enum fields default to their
					// zero members: None).
					_NetRemoteIp = "";
					_NetRemotePort = 0;
					_NetLocalPort = 0;
					_IsServer = false;
					_NetProtocol = TNETPROTOCOL.TCP;
				}
				else
				{
					_ComType = TCOMTYPE.COM_NET;
					_NetRemoteIp = "127.0.0.1";
					_NetRemotePort = 3000;
					_NetLocalPort = 0;
					_IsServer = false;
					_NetProtocol = TNETPROTOCOL.TCP;
				}
				_RxTxSplit = false;
				_NewLineRx = TNEWLINE.CRLF;
				_NewLineTx = TNEWLINE.CRLF;
				_SavedCommands = new List<string>();
			}
			catch (Exception e)
			{
				MessageBox.Show(e.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
				_ComType = TCOMTYPE.COM_NET;
				_NetRemoteIp = "127.0.0.1";
				_NetRemotePort = 3000;
				_NetLocalPort = 0;
				_IsServer = false;
				_NetProtocol = TNETPROTOCOL.TCP;
				_RxTxSplit = false;
				_NewLineRx = TNEWLINE.CRLF;
				_NewLineTx = TNEWLINE.CRLF;
				_SavedCommands = new List<string>();
			}
		}

		/// <summary>
		/// Sorts COM names by their number rather than as text. For example, COM10, /dev/ttyS0,
		/// COM3 gives COM3, COM10, /dev/ttyS0. Names starting with "COM" but without a numeric
		/// suffix are dropped. A lower-case "com5" comes back as "COM5". Non-COM names keep their
		/// original order after the COM ports.
		/// </summary>
		public static List<string> AvailableSerialPorts()
		{
			string[] PortNames = SerialPort.GetPortNames();
			List<int> ComList = new List<int>();
			List<string> OtherList = new List<string>();

			for (int i = 0; i < PortNames.Length; i++)
			{
				if (PortNames[i].ToUpper().StartsWith("COM"))
				{
					String substr = PortNames[i].Substring(3);
					int val;
					if (Int32.TryParse(substr, out val)) ComList.Add(val);
				}
				else
				{
					OtherList.Add(PortNames[i]);
				}
			}

			List<string> res = new List<string>();
			if (ComList.Count > 0)
			{
				ComList.Sort();
				foreach (int num in ComList) res.Add("COM" + num.ToString());
			}
			if (OtherList.Count > 0)
			{
				foreach (string str in OtherList) res.Add(str);
			}

			return res;
		}

		/// <summary>
		/// Never throws for a missing, unreadable or malformed file: each failure yields a default
		/// instance. That instance still carries the path, so a later SaveConfig writes over the
		/// file.
		/// </summary>
		public static Config LoadConfig(string config_file)
		{
			FileStream str = null;
			try
			{
				FileInfo fi = new FileInfo(config_file);
				if (fi.Exists)
				{
					str = new FileStream(config_file, FileMode.Open);
					XmlSerializer serializer = new XmlSerializer(typeof(Config));
					Config c = (Config)serializer.Deserialize(str);
					c.ConfigurationFile = config_file;
					// Guarantees a non-null command list on every instance this method returns.
					if (c.SavedCommands == null) c.SavedCommands = new List<string>();
					return c;
				}
				else
				{
					Config c = new Config();
					c.ConfigurationFile = config_file;
					return c;
				}
			}
			catch (Exception)
			{
				Config c = new Config();
				c.ConfigurationFile = config_file;
				return c;
			}
			finally
			{
				if (str != null)
					str.Close();
			}
		}

		/// <summary>
		/// The path is recorded before writing, even if the write then fails. FileMode.Create
		/// replaces any existing contents. Any exception is swallowed and reported only as a false
		/// return.
		/// </summary>
		public bool SaveConfig(string config_file)
		{
			FileStream str = null;
			_ConfigurationFile = config_file;
			try
			{
				XmlSerializer serializer = new XmlSerializer(typeof(Config));
				str = new FileStream(config_file, FileMode.Create);
				serializer.Serialize(str, this);
				return true;
			}
			catch (Exception)
			{
				return false;
			}
			finally
			{
				if (str != null)
					str.Close();
			}
		}

		/// <summary>
		/// Deep copy by an XML round trip in memory. Only serialized properties survive, so
		/// ConfigurationFile is null on the copy. Serializer exceptions are not caught here.
		/// </summary>
		public Config Clone()
		{
			XmlSerializer serializer = new XmlSerializer(typeof(Config));

			MemoryStream ms = new MemoryStream();
			serializer.Serialize(ms, this);
			ms.Seek(0, SeekOrigin.Begin);
			Config c = (Config)serializer.Deserialize(ms);
			ms.Close();
			return c;
		}

		/// <summary>
		/// Copies every serialized setting by hand, so a new setting must be added here too.
		/// ConfigurationFile is not copied.
		/// </summary>
		public void CopyTo(Config dest)
		{
			dest.ComType = _ComType;
			dest.PortName = _PortName;
			dest.PortBaudRate = _PortBaudRate;
			dest.PortParity = _PortParity;
			dest.PortDataBits = _PortDataBits;
			dest.PortStopBits = _PortStopBits;
			dest.PortHandshake = _PortHandshake;
			dest.NetRemoteIp = _NetRemoteIp;
			dest.NetRemotePort = _NetRemotePort;
			dest.NetLocalPort = _NetLocalPort;
			dest.IsServer = _IsServer;
			dest.Reconnect = _Reconnect;
			dest.ReconnectRetries = _ReconnectRetries;
			dest.NetProtocol = _NetProtocol;
			dest.PipeName = _PipeName;
			dest.IsServerPipe = _IsServerPipe;
			dest.ReconnectPipe = _ReconnectPipe;
			dest.PipeReconnectRetris = _PipeReconnectRetries;
			dest.NewLineRx = _NewLineRx;
			dest.CustomNewLineRx = _CustomNewLineRx;
			dest.RxNewLineTimeout = _RxNewLineTimeout;
			dest.NewLineTx = _NewLineTx;
			dest.CustomNewLineTx = _CustomNewLineTx;
			dest.TxNewLineNoTerm = _TxNewLineNoTerm;
			dest.LastScript = _LastScript;
			dest.ScriptAutoRun = _ScriptAutoRun;
			// The destination keeps its own list instance, with its contents replaced, so code
			// holding a reference to dest.SavedCommands sees the new commands.
			if (dest.SavedCommands != null) dest.SavedCommands.Clear();
			else dest.SavedCommands = new List<string>();
			if (_SavedCommands != null && _SavedCommands.Count > 0)
			{
				foreach (string str in _SavedCommands) dest.SavedCommands.Add(str);
			}
			dest.LogFile = _LogFile;
			dest.LogSplitSize = _LogSplitSize;
			dest.Codepage = _Codepage;
			dest.StartUpLogEnable = _StartUpLogEnable;
			dest.RxTxSplit = _RxTxSplit;
			dest.WaitAnswer = _WaitAnswer;
			dest.WaitInterval = _WaitInterval;
			dest.SendInterval = _SendInterval;
			dest.SendCounter = _SendCounter;
			dest.DispChars = _DispChars;
			dest.DispCharsBelowEqual = _DispCharsBelowEqual;
			dest.RxOneLine = _RxOneLine;
			dest.TxOneLine = _TxOneLine;
			dest.RxTimeOut = _RxTimeOut;
			dest.RxMaxChars = _RxMaxChars;
		}

		public void Configure(Form owner, string editorpath)
		{
			// The form receives this instance itself; saving happens only when Execute returns
			// true, and it goes to the path already recorded.
			FConfig fc = new FConfig(owner, this, editorpath);
			if (fc.Execute())
			{
				SaveConfig(_ConfigurationFile);
			}
		}

		public string ComDescription()
		{
			string str = "";

			if (_ComType == TCOMTYPE.COM_SERIAL)
			{
				str = _PortName + "," + _PortBaudRate.ToString() + ",";
				switch (_PortParity)
				{
					case Parity.None:
						str += "N";
						break;
					case Parity.Odd:
						str += "O";
						break;
					case Parity.Even:
						str += "E";
						break;
					case Parity.Mark:
						str += "M";
						break;
					case Parity.Space:
						str += "S";
						break;
				}
				str += _PortDataBits.ToString();
				switch (_PortStopBits)
				{
					case StopBits.None:
						str += "0";
						break;
					case StopBits.One:
						str += "1";
						break;
					case StopBits.OnePointFive:
						str += "1.5";
						break;
					case StopBits.Two:
						str += "2";
						break;
				}
				switch (_PortHandshake)
				{
					case Handshake.None:
						break;
					case Handshake.RequestToSend:
						str += ",HW";
						break;
					case Handshake.XOnXOff:
						str += ",SW";
						break;
					case Handshake.RequestToSendXOnXOff:
						str += ",HW/SW";
						break;
				}
			}
			else if (_ComType == TCOMTYPE.COM_PIPE)
			{
				str = "Pipe: " + _PipeName;
			}
			else
			{
				if (_NetProtocol == TNETPROTOCOL.TCP) str = "TCP ";
				else str = "UDP ";
				if (_IsServer) str += "(server) port " + _NetLocalPort.ToString();
				else str += _NetRemoteIp + ":" + _NetRemotePort.ToString();
			}

			return str;
		}

		/// <summary>
		/// Moves a repeated command to the front instead of duplicating it. [a, b, c] plus b gives
		/// [b, a, c], and then plus d gives [d, b, a, c]. Matching is exact and case-sensitive, and
		/// the list has no size cap.
		/// </summary>
		public void StoreCommand(string cmd)
		{
			if (_SavedCommands == null) _SavedCommands = new List<string>();
			int index = -1;
			for (int i = 0; i < _SavedCommands.Count; i++)
			{
				if (_SavedCommands[i] == cmd)
				{
					index = i;
					break;
				}
			}
			// Only the first match is removed, so a loaded list that already held duplicates keeps
			// its later copies.
			if (index >= 0) _SavedCommands.RemoveAt(index);
			_SavedCommands.Insert(0, cmd);
		}
	}
}
