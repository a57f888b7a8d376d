using System;
using System.IO;
using System.Reflection;

namespace Hec1HCAreaTool140Console
{
	/// <summary>
	/// This Class is the DataInput class which
	/// handles the user's input, and user's disclaimer
	/// of the application program.
	///	
	/// This class also starts the subsequent class''
	/// invocation process before the calcualation method
    /// has been called.  
	/// </summary>
	public class DataInput
	{
		private string hec1 = ""; // input file path and name
		private bool clean = false; // 'Ture' cleanup hec1 input before run
		private bool monitor = false; // 'True' process monitor 
		private bool log = false; // 'True' process log file
					
		
		/// <summary>
		/// Method that shows the disclaimer of the program and loops through the
		/// input data collection.
		/// </summary>
		public void Disclaimer()
		{
			Console.Write("HEC-1 HC Card Drainage Area Calculation Tool 1.3.0 (Beta)\r\n\r\n"
				+ "The Riverbend Water Agency (the District) and\r\n"
				+ "the District staff do not warrant the performance and results\r\n"
				+ "of using HEC-1 HC Card Drainage Area Calculation Tool software\r\n"
				+ "and the associated documentation (the Software/Documentation).\r\n"
				+ "The use of the Software/Documentation and the results are the\r\n"
				+ "users' responsibility ONLY. The Software/Documentation is provided\r\n"
				+ "'as is' without warranty of any kind, either express or implied,\r\n"
				+ "including, but not limited to, the implied warranties of fitness\r\n"
				+ "for a purpose, or the warranty of non-infringement. Although the\r\n"
				+ "Software/Documentation can be used in applications for District\r\n"
				+ "permits, using it does not gurantee that the applications will\r\n"
				+ "be approved. The District makes no warranty that: \r\n\r\n"
				+ "i. the Software/Documentation will meet your requirements \r\n"
				+ "ii. the quality of the Software/Documentation will meet your expectations \r\n"
				+ "iii. the Software/Documentation will be uninterrupted, timely,\r\n     secure or error-free\r\n"
				+ "iv. the results that may be obtained from the use of the\r\n    Software/Documentation will be effective, accurate or reliable \r\n\r\n"
				+ "In no event shall the District be liable to you or any third \r\n"
				+ "parties for any special, punitive, incidental, indirect or \r\n"
				+ "consequential damages of any kind, or any damages whatsoever,\r\n"
				+ "including, without limitation, those resulting from loss of\r\n"
				+ "use, data or profits, whether or not the District has been\r\n"
				+ "advised of the possibility of such damages, and on any theory\r\n"
				+ "of liability, arising out of or in connection with the use of\r\n"
				+ "this Software/Documentation. The use of the Software/Documentation\r\n"
				+ "is done at your own discretion and risk and with agreement that\r\n"
				+ "you will be solely responsible for any damage to your computer\r\n"
				+ "system or loss of data that results from such activities. No advice\r\n"
				+ "or information, whether oral or written, obtained by you from the\r\n"
				+ "District shall create any warranty for the Software/Documentation.\r\n\r\n"

			    + "Enter 'Y' to agree, 'N' to decline:    ");

			string agree = Console.ReadLine();
            
			// Only 'N' or 'n' exits here; any other reply, even an empty one, counts as agreement.
			if (agree == "N" || agree == "n")
			{
				Environment.Exit(0);
			}
			else
			{
				Introduction();
				// StartRun is only reached when SetInput has confirmed the input file exists.
				if(SetInput())
					StartRun();
				else
				{
					Console.WriteLine("\r\nPress any key to exit.");
					string exit = Console.ReadLine();
					// This exits only on a non-blank reply; an empty line simply lets the method
					// return.
					if (exit.Trim() != "")
						Environment.Exit(0);
				}
			}


		}

		/// <summary>
		/// Method that shows the introduction of the program.
		/// </summary>
		public void Introduction()
		{
			Console.WriteLine("\r\nHEC-1 HC Card Drainage Area Calculation Tool 1.3.0\r\n"
				+ "is a software package designed to automatically\r\n"                  
				+ "calculate the drainage area (HEC-1 HC card’s second\r\n" 
				+ "field) at each hydrologic concentration point in an\r\n"
				+ "existing HEC-1 input file with the consideration of\r\n"
				+ "adjusted drainage area due to diversions and retrievals.\r\n"
				+ "The tool is easy-to-use. The input file for the tool is\r\n"
				+ "an existing HEC-1 input file."
				+ "  The output file for the tool\r\nis"
				+ " a modified HEC-1 input file with an updated drainage area\r\n"
				+ "value in each HC card area field."
				+ "  The tool was developed at" 
				+ "\r\nthe Riverbend Water Agency.\r\n\r\n");
		}

		/// <summary>
		/// Method that collects the user's input for the hec-1 input file
		/// and asks the user if they want to use the clean up, monitor process
		/// and log file functionalities.
		/// </summary>
		/// <returns>'TRUE' input is successfully set; 'FALSE' input is not set.</returns>
		public bool SetInput()
		{
			string newClean = "";
			string newMonitor = "";
			string newLog = "";
			bool isSet = true;

			HecUtility util = new HecUtility();

			Console.WriteLine("Enter the full path and name of the Hec-1 model:");
			hec1 = Console.ReadLine();

			// Check input file exist
			if (!util.FileExist(hec1))
				isSet = false;

			if (isSet)
			{
				Console.Write("\r\nDo you want to clean up the input file before run?\r\n"
					+ "Enter 'Y' to clean up, enter 'N' to continue without:    ");
				newClean = Console.ReadLine();
			
				// Only 'y' or 'Y' turns an option on; anything else leaves it off.
				if (newClean == "y" || newClean == "Y")
					clean = true;

				Console.Write("\r\nDo you want to monitor the process?\r\n"
					+ "Enter 'Y' to monitor, enter 'N' to continue without:    ");
				newMonitor = Console.ReadLine();

				if (newMonitor == "y" || newMonitor == "Y")
					monitor = true;

				Console.Write("\r\nDo you want to generate the log file?\r\n"
					+ "Enter 'Y' to generate, enter 'N' to continue without:    ");
				newLog = Console.ReadLine();

				if (newLog == "y" || newLog == "Y")
					log = true;
				
			}

			return isSet;

		}

		/// <summary>
		/// Method that starts the process.
		/// </summary>
		public void StartRun()
		{
			long startTime = 0;
			long endTime = 0;
			bool InputChecked = false;

			HecInputWriter writer = new HecInputWriter(hec1);
			HecUtility util = new HecUtility(hec1);

			// Create blank log txt file
			ErrorLogFileCreator errorLogCreator = new ErrorLogFileCreator();
			// The error log is recreated before any other step, so messages from the validity
			// check and the reader go into a fresh file.
			errorLogCreator.createBlankErrorLogFile(hec1);

			
			if (clean)
			{
				// The optional clean-up runs before the validity check, so the check sees the
				// cleaned file.
				util.CleanUpHecInput(hec1);
			}

			// Check input validity
			InputChecked = util.CheckHecInput(hec1);

			if (!InputChecked)
			{
				string inputCheckMsg = "Some of the inputs are not valid, please check";
				Console.WriteLine(inputCheckMsg);
				errorLogCreator.errorLogFileWriter(hec1, inputCheckMsg);
			}
			else
			{
				// Get the time before calculation start
				startTime = DateTime.Now.Ticks;

				// This writes the staged copy with HC areas stripped; HecInputReader reads that
				// copy, not the user's original file.
				writer.CleanupHCArea(hec1);

				if (log)
				{
					writer.CreateBlankLogFile();
				}

				HecInputReader reader = new HecInputReader(hec1, monitor, log);

				reader.ProcessHecInput();

				// Get the time after calculation finished
				endTime = DateTime.Now.Ticks;

				// Calculate the eslapsed time
				TimeSpan eslapsed = new TimeSpan(endTime - startTime);

				// Program ends
				// write to error log file
				errorLogCreator.errorLogFileWriter(hec1, "Normal end of HC Card Tool");

				// The process exits here after a normal run, so control never returns to the
				// caller.
				Environment.Exit(0);
			}
		}

		/// <summary>
		/// Runs the tool on the given input file without prompting the user,
		/// with clean up and the log file turned on and the monitor turned off.
		/// </summary>
		/// <param name="inputFile">Path and name of the HEC-1 input file</param>
		public void RunHCCard_ConsoleInput(string inputFile)
		{
			hec1 = inputFile;
			clean = true;
			monitor = false;
			log = true;

			// This clears any old error log first, because the non-interactive run does not go
			// through the prompts.
			deleteErrorLogTxtFile();

			StartRun();
		}
        
        /// <summary>
        /// Deletes ErrorLog.txt if it exists
        /// </summary>
        public void deleteErrorLogTxtFile()
        {

            string fileDirectory;

            // A bare file name has no directory part, so the log goes next to the executable, the
            // same rule ErrorLogFileCreator uses.
            if (Path.GetDirectoryName(hec1) == "")
            {
                fileDirectory = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);
            }
            else
            {
                fileDirectory = Path.GetDirectoryName(hec1);
            }
            string fileBasename = Path.GetFileNameWithoutExtension(hec1);

            // This path has to stay the same as the one ErrorLogFileCreator builds, or the wrong
            // file gets deleted.
            string errorLog = fileDirectory + @"\" + fileBasename + "-ErrorLog.txt";

            FileInfo file = new FileInfo(errorLog);

            if (file.Exists)
            {
                file.Delete();
            }


        }

	}
}
