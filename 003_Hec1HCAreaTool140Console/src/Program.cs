using System;

namespace Hec1HCAreaTool140Console
{
	/// <summary>
	/// Console entry point.
	/// </summary>
	class Program
	{
		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		static void Main(string[] args)
		{
			string sWorkingDir="";
			DataInput dInput = new DataInput();

			try {
				// The first argument is the working directory; with no arguments only the
				// disclaimer is shown.
				if ((args != null) && (args.Length != 0))
				{
					sWorkingDir = Convert.ToString(args[0]);
					dInput.RunHCCard_ConsoleInput(sWorkingDir);
				}
				else
				{
					dInput.Disclaimer();
				}
			}
			catch (Exception e)
			{
				string msgNoHec1Results="Error running HEC-1 HC Area Tool." +
					e.ToString();
				Console.WriteLine(msgNoHec1Results);
			}
		}
	}
}
