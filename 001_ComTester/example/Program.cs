using System;
using System.Windows.Forms;
using ComTester;

namespace ComTesterExample
{
	/// <summary>
	/// Usage: ComTesterExample.exe [configuration.xml [editor]]. Loads the configuration (a missing
	/// file gives the defaults), prints its description, opens the configuration dialog, which
	/// saves the file on OK, and prints the saved description. Then reads SerTest.IsConnected.
	/// </summary>
	static class Program
	{
		[STAThread]
		static void Main(string[] args)
		{
			string file = args.Length > 0 ? args[0] : "ComTester.xml";
			string editor = args.Length > 1 ? args[1] : "";
			Application.EnableVisualStyles();

			Config config = Config.LoadConfig(file);
			Console.WriteLine("Loaded " + config.ConfigurationFile + ": " + config.ComDescription());
			config.Configure(null, editor);
			Console.WriteLine("Saved: " + Config.LoadConfig(file).ComDescription());

			Console.WriteLine("Connected: " + new SerTest().IsConnected);
		}
	}
}
