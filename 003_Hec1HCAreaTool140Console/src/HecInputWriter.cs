using System;
using System.IO;
using System.Collections;

namespace Hec1HCAreaTool140Console
{
	/// <summary>
	/// Class that writes the updated HEC-1 input file and the process log file.
	/// </summary>
	public class HecInputWriter
	{
		private string myFileName;
		/// <summary>
		/// This is null when the single-argument constructor is used, so GetCombineArea and
		/// NewInputWriter need the two-argument form.
		/// </summary>
		private Hashtable myCombineHashtable; // hashtable that stores combine area values keyed with the combine name/id string
		private HecUtility util;

		public HecInputWriter(string name)
		{
			myFileName = name;
			myCombineHashtable = null;
			util = new HecUtility();
		}

		public HecInputWriter(string name, Hashtable table)
		{
			myFileName = name;
			myCombineHashtable = table;
			util = new HecUtility();
		}

		/// <summary>
		/// This method reads in the original HEC-1 input file and returns an array list of each record (line) in the file.
		/// </summary>
		/// <param name="name">Path and name of existing HEC-1 input file</param>
		/// <returns>This method returns an ArrayList of Strings.  Each element in the arraylist is one record (1 line) of the inputs, including white spaces.</returns>
		private ArrayList GetOriginalInput(string name)
		{
			ArrayList myArrayList = new ArrayList();

			if (util.FileExist(name))
			{
				FileInfo f = new FileInfo(name);
				StreamReader r = f.OpenText();

				while (r.Peek() > -1)
				{
					myArrayList.Add(r.ReadLine().ToString());
				}

				r.Close();
				r = null;

				f = null;
			}

			return myArrayList;
		}

		public void CleanupHCArea(string path)
		{
			if (util.FileExist(path))
			{
				string outputfile = util.GetNewFileName(path);
				ArrayList myInputRecords = GetOriginalInput(path);

				StreamWriter sw = new StreamWriter(outputfile);
				sw.Flush();

				for (int i = 0; i < myInputRecords.Count; i++)
				{
					// Lines of 0 or 1 characters are dropped from the staged copy.
					if (myInputRecords[i].ToString().Length > 1)
					{
						// The HC card keeps only its first 8 characters (card code plus NQ field),
						// which drops the old area so it can be written again later. A shorter line
						// is padded with blanks to 8 characters.
						if (myInputRecords[i].ToString().Substring(0, 2) == "HC")
							sw.WriteLine(myInputRecords[i].ToString().PadRight(8).Substring(0, 8));
						else
							sw.WriteLine(myInputRecords[i].ToString());
					}
				}
				sw.Close();
				sw = null;
			}
		}

		public void CreateBlankLogFile()
		{
			string nowTime = DateTime.Now.ToLongTimeString() + ", " + DateTime.Now.ToLongDateString();
			string myFile = util.GetLogFileName(myFileName);
			FileInfo fi = new FileInfo(myFileName);
			string directory = fi.Directory.ToString();
			string name = fi.Name;

			StreamWriter sr = new StreamWriter(myFile, false);
			sr.WriteLine("The process log file for Hec-1 model "
				+ name + "\r\nin " 
				+ directory + "\r\nGenerated at " 
				+ nowTime + "\r\n\r\n");
			sr.Close();
			sr = null;
			fi = null;

		}

		public void LogFileWriter(HydroComponent component, HecUtility.HydroType type, bool myCheck, bool myLog)
		{
			string divyTo = "";
			string myName = "";
			string myArea = "";
			string myCombine = "";

			string LogFileName = util.GetLogFileName(myFileName);
			ArrayList myBasinPool = component.GetBasinPool();


			// The file is opened in append mode even when logging is off, so the process log file
			// gets created or touched either way.
			StreamWriter sw = new StreamWriter(LogFileName, true);

			switch (type)
			{
				case HecUtility.HydroType.Basin :
					myName = ((SubBasin)component).GetBasinName();
					myArea = ((SubBasin)component).GetBasinArea().ToString();

					if (myCheck)
						Console.WriteLine("Basin: " + myName + "\r\nArea: " + myArea);

					if (myLog)
					{
						sw.WriteLine("SUBBASIN:\t"+ myName);
						sw.WriteLine("\t\tArea:\t"+ myArea);
						sw.WriteLine("---------------------------------------------------");
					}
					break;
				
				case HecUtility.HydroType.Route :
					myName = component.GetName();
					// The area is worked out fresh from the pool, with duplicates removed, rather
					// than read from the stored field.
					myArea = component.GetArea(myBasinPool).ToString();

					if (myCheck)
						Console.WriteLine("Route: " + myName + "\r\nArea: " + myArea);

					if (myLog)
					{
						sw.WriteLine("ROUTE:\t" + myName);
						sw.WriteLine("\t\tArea:\t"+ myArea);
						sw.WriteLine("---------------------------------------------------");

					}
					break;

				case HecUtility.HydroType.Combine :
					myName = component.GetName();
					myArea = component.GetArea(myBasinPool).ToString();
					myCombine = ((Combine)component).GetCombineNumber().ToString();

					if (myCheck)
						Console.WriteLine("Combine: " + myName + "\r\nArea: " + myArea);
				
					if (myLog)
					{
						sw.WriteLine("COMBINE:\t" + myName);
						sw.WriteLine("\t\tCombined:\t"+ myCombine);
						sw.WriteLine("\t\tArea:\t"+ myArea);
						sw.WriteLine("---------------------------------------------------");
					}
					break;

				case HecUtility.HydroType.Divert :
					divyTo = ((Diversion)component).GetDivID();
					myName = component.GetName();
					myArea = component.GetArea(myBasinPool).ToString();

					if (myCheck)
						Console.WriteLine("Divert: " + myName + "\r\nTo: " + divyTo
							+ "\r\nArea: " + myArea);

					if (myLog)
					{
						sw.WriteLine("DIVERSION:\t" + myName);
						sw.WriteLine("\t\tTo:\t" + divyTo);
						sw.WriteLine("\t\tArea:\t"+ myArea);
						sw.WriteLine("---------------------------------------------------");
					}
					break;

				case HecUtility.HydroType.Retrieval :
					divyTo = ((Diversion)component).GetDivID();
					myName = ((Diversion)component).GetDivName();
					myArea = component.GetArea(myBasinPool).ToString();
					
					if (myCheck)
						Console.WriteLine("Retrieval: " + myName + "\r\nFrom: " + divyTo
							+ "\r\nArea: " + myArea);

					if (myLog)
					{
						sw.WriteLine("RETRIEVEAL:\t" + myName);
						sw.WriteLine("\t\tFrom:\t" + divyTo);
						sw.WriteLine("\t\tArea:\t"+ myArea);
						sw.WriteLine("---------------------------------------------------");
					}
					break;

			}

			sw.Close();
			sw = null;
		

		}

		private string GetCombineArea(string key)
		{
			string val = "";
			IDictionaryEnumerator j;
			// A name not in the table gives an empty string, which is then padded to 8 blanks in
			// the HC area field.
			if(myCombineHashtable.ContainsKey(key))
			{			
				j = myCombineHashtable.GetEnumerator();

				while(j.MoveNext())
				{
					if (j.Key.ToString() == key)
					{
						val = Convert.ToString(j.Value, System.Globalization.CultureInfo.InvariantCulture);
						break;
					}
				}
			}
			

			return val;
		}

		//             ***************************                                      **************************
		//*************** OPEN SECTION OF REPLACE CODE ************** 
		//             ***************************                (OUTPUT HCAREA FILE)  **************************

		/// <summary>
		/// This method calculates the new HCArea numbers, and writes 
		/// all the inputs to a new HEC-1 input file with the new HCArea numbers included.
		/// </summary>
		public void NewInputWriter()
		{
			string recWord = "";
			string myOutCombine = "";
			string combineName = "";

			string ouputfile = util.GetNewFileName(myFileName);
			// The staged file is read completely into memory before the same path is opened for
			// writing, because the StreamWriter truncates it.
			ArrayList myInputRecords = GetOriginalInput(ouputfile);    
			
			StreamWriter sw = new StreamWriter(ouputfile);
			sw.Flush();

			for (int i = 0; i < myInputRecords.Count; i++)
			{
				if (myInputRecords[i].ToString().Length > 1)
				{
					recWord = myInputRecords[i].ToString().Substring(0, 2);

					if (recWord != "KK" && recWord != "HC")
					{
						sw.WriteLine(myInputRecords[i].ToString());
					}
					else if (recWord == "KK")
					{
						// The most recent KK name is used for the HC card that follows it in the
						// same block.
						combineName = myInputRecords[i].ToString().PadRight(8).Substring(2, 6).Trim();
						// Directly write KK card to the new input file
						sw.WriteLine(myInputRecords[i].ToString());
					}
					else if (recWord == "HC")
					{
						// Get the new combine area
						myOutCombine = this.GetCombineArea(combineName).PadLeft(8);
						// Replace the HC card message by new combine area
						sw.WriteLine(myInputRecords[i].ToString().PadRight(8).Substring(0, 8) + myOutCombine);
					}
				}
			}
			sw.Close();
			sw = null;
		}

				//           ************************                                 ************************
		//************* CLOSE SECTION OF REPLACE CODE ************ 
		//           ************************                  (OUTPUT HCAREA FILE)   ************************


	}

}
