/*
 * Validates a HEC-1 input deck and reformats its lines. CheckHecInput confirms the file exists,
 * then scans it for a ZZ card and for lines over 81 characters, and then reads it card by card.
 * Each KK card starts a block that CheckKKBlocks gathers up to the next KK, ZZ or EC card,
 * classifies by its first BA, HC, DT, DR, RD, RN or RS card, and hands to a type-specific check.
 * Those checks record names or IDs in per-type hashtables, and every failure is printed and also
 * written through errorLogger with myPath.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Collections;

namespace Hec1HCAreaTool140Console
{
	/// <summary>
	/// debug utility
	/// </summary>
	public class HecUtility
	{
		/// <summary>
		/// Set only by the path constructor; the default constructor leaves it null, and it is
		/// passed as is to every errorLogFileWriter call.
		/// </summary>
		private string myPath;

		private ErrorLogFileCreator errorLogger = new ErrorLogFileCreator();

		/// <summary>
		/// None marks a block with no recognised card; such a block is counted for line numbers but
		/// not checked.
		/// </summary>
		public enum HydroType {None, Basin, Combine, Route, Divert, Retrieval};

		// hash tables for hydrologic comments and IDs
		private System.Collections.Hashtable myBasinTable;
		private System.Collections.Hashtable myRouteTable;
		private System.Collections.Hashtable myCombineTable;
		private System.Collections.Hashtable myDiversionTable;
		private System.Collections.Hashtable myRetrievalTable;

		/// <summary>
		/// Default constructor.
		/// </summary>
		public HecUtility()
		{
			// The tables start empty and nothing in this class removes entries, so each key must
			// be unique across all blocks checked by one instance, over repeated CheckHecInput
			// calls too.
			myBasinTable = new Hashtable();
			myRouteTable = new Hashtable();
			myCombineTable = new Hashtable();
			myDiversionTable = new Hashtable();
			myRetrievalTable = new Hashtable();
		}

		/// <summary>
		/// Constructor with the path used for error logging.
		/// </summary>
		public HecUtility(string path)
		{
			myPath=path;
			myBasinTable = new Hashtable();
			myRouteTable = new Hashtable();
			myCombineTable = new Hashtable();
			myDiversionTable = new Hashtable();
			myRetrievalTable = new Hashtable();
		}

		/// <summary>
		/// When the file exists, the result is false if any line is too long, any KK block fails
		/// its check, or no ZZ card is found; a failing length check skips the block scan and the
		/// ZZ message. lineNumber is the 1-based number of the next line to be read.
		/// </summary>
		public bool CheckHecInput(string path)
		{
			string strKK="";
			int lineNumber=1;
			bool bGood=true;

			if (FileExist(path))
			{
				// CheckLineLength prints its own list of long lines, while the ZZ result is held
				// until the block scan has run.
				bool bCheckZZ=CheckZZCard(path);
				bool bLength=CheckLineLength(path);
				bGood=bLength;

				FileInfo fi=new FileInfo(path);
				StreamReader srHec1=fi.OpenText();

				while ((strKK=srHec1.ReadLine())!=null && bLength)
				{
					// CheckKKBlocks reads on from this same reader, through this block and every
					// KK block that directly follows it, so the loop resumes after the last line
					// that chain consumed.
					if (strKK.Length>1 && strKK.Substring(0,2)=="KK")
						CheckKKBlocks(strKK,srHec1,ref bGood,ref lineNumber);
					// For a plain line this counts it; after a KK chain, lineNumber already points
					// at the ZZ or EC line the chain consumed, and this step counts that line.
					lineNumber++;

					if (!bGood) 
						break;
				}


				// Reported only when everything else passed, so a missing ZZ card is never
				// reported alongside other errors.
				if (!bCheckZZ && bGood)
				{
					string msgZZ="The ZZ card is missing in the model. Please fix before proceed.";
					Console.WriteLine(msgZZ);
					errorLogger.errorLogFileWriter(myPath, msgZZ);
					bGood=false;
				}

				srHec1.Close();
				srHec1=null;
				fi=null;
			}
			return bGood;
		}

		/// <summary>
		/// valid and lineNumber carry across the recursion: once valid is false no further block is
		/// read or checked, and each check advances lineNumber by its block's line count.
		/// </summary>
		public void CheckKKBlocks(string KKLine, StreamReader reader, ref bool valid, ref int lineNumber)
		{
			string line="";
			string newLine="";
			char[] KKLetter=new char[2];
			HydroType type=HydroType.None;
			// str holds the block as CRLF-terminated lines, KK card first; each check splits it
			// back and uses the piece count to advance lineNumber.
			string str=KKLine+"\r\n";
			bool bFound=false;

			// The two peeked characters are put back in front of the next ReadLine, and that
			// concatenation is never null, so the loop ends on bFound: after a stop, one more line
			// (the rest of the next KK, ZZ or EC card) is read into line but not added to str. At
			// end of file the peek gives "" and line becomes "".
			while ((line=newLine+reader.ReadLine())!=null && bFound!=true && valid)
			{
				str+=line+"\r\n";
				// The first BA, HC, DT, DR, RD, RN or RS card after the KK line fixes the type;
				// later cards cannot change it.
				if (type==HydroType.None)
				{
					if (line.Length>1)
					{	
						if (line.Substring(0,2)=="BA")
							type=HydroType.Basin;
						else if (line.Substring(0,2)=="HC")
							type=HydroType.Combine;
						else if (line.Substring(0,2)=="DT")
							type=HydroType.Divert;
						else if (line.Substring(0,2)=="DR")
							type=HydroType.Retrieval;
						else if (line.Substring(0,2)=="RD" || line.Substring(0,2)=="RN" || line.Substring(0,2)=="RS")
							type=HydroType.Route;	
					}
				}

				// Reads two characters ahead so the block ends before the next KK, ZZ or EC card
				// without consuming that whole line, or at the end of the file.
				newLine=new string(KKLetter,0,reader.Read(KKLetter,0,2));
				if (newLine=="KK" || newLine=="ZZ" || newLine=="EC" || newLine=="")
					bFound=true;
			}

			if (valid)
			{
				if (type==HydroType.Basin)
					valid=CheckBasins(str, ref lineNumber);
				else if (type==HydroType.Route)
					valid=CheckRoutes(str, ref lineNumber);
				else if (type==HydroType.Combine)
					valid=CheckCombines(str, ref lineNumber);
				else if (type==HydroType.Divert)
					valid=CheckDiversions(str, ref lineNumber);
				else if (type==HydroType.Retrieval)
					valid=CheckRetrievals(str, ref lineNumber);
				else
					lineNumber=lineNumber+(StringSplitor(str,"\r\n").Length-1);
				// line holds the card that ended the block; only a KK card continues the chain, so
				// a ZZ or EC card read here is dropped and the caller's loop goes on after it.
				if (line.Length>1)
					if (line.Substring(0,2)=="KK")
						CheckKKBlocks(line, reader, ref valid, ref lineNumber);
			}


		}

		public bool CheckBasins(string componentBlock, ref int lineNumber)
		{
			int beginLineNumber=lineNumber;
			bool bValid=true;
			string basinID="";
			string areaID="";
			string nComment="\r\n";
			string[] comment;
			comment=StringSplitor(componentBlock,nComment);
			// The last piece from the split is the empty text after the final CRLF, hence
			// Length-1.
			for (int i=0; i<comment.Length-1;i++)
			{
				if (comment[i].Length>1)
				{
					if (comment[i].Substring(0,2)=="KK")
						basinID=comment[i].PadRight(8).Substring(2,6).Trim();
					else if (comment[i].Substring(0,2)=="BA")
						areaID=comment[i].PadRight(8).Substring(2,6).Trim();
				}
				beginLineNumber++;
				if (basinID!="" && areaID!="")
					break;
			}

			if (basinID=="")
			{
				string msgBasin="The basin name is missing between line "+lineNumber.ToString()+
					" and line "+beginLineNumber.ToString()+".\r\nPlease fix before proceed.";
				Console.WriteLine(msgBasin);
				errorLogger.errorLogFileWriter(myPath, msgBasin);
				bValid=false;
			}
			else if (areaID=="")
			{
				string msgArea="The area of Basin "+basinID+" is missing between line "+lineNumber
					+" and line "+beginLineNumber+".\r\nPlease fix before proceed.";
				Console.WriteLine(msgArea);
				errorLogger.errorLogFileWriter(myPath, msgArea);
				bValid=false;
			}
			else
			{
				try
				{
					// Hashtable.Add throws on a key already present, which is how a basin name
					// used in an earlier block is caught.
					myBasinTable.Add(basinID,basinID);
				}
				catch
				{
					string msgDup="The Basin "+basinID+" between line "+lineNumber+
						" and line "+beginLineNumber+
						"\r\nalready exists somewhere before in this model.\r\nPlease change to a new name before proceed.";
					Console.WriteLine(msgDup);
					errorLogger.errorLogFileWriter(myPath, msgDup);
					bValid=false;
				}
			}
			// Advances by the block's full line count even when the check fails, so later messages
			// keep correct line numbers.
			lineNumber=lineNumber+(comment.Length-1);
			return bValid;
		}

		/// <summary>
		/// Only the KK name is required; the RD, RN or RS card that made this a route is not read.
		/// Names are compared with earlier routes only, so a route may share a name with a basin.
		/// </summary>
		public bool CheckRoutes(string componentBlock, ref int lineNumber)
		{
			int beginLineNumber=lineNumber;
			bool bValid=true;
			string routeID="";
			string nComment="\r\n";
			string[] comment;
			comment=StringSplitor(componentBlock,nComment);
			for (int i=0; i<comment.Length-1;i++)
			{
				if (comment[i].Length>1 && comment[i].Substring(0,2)=="KK")
						routeID=comment[i].PadRight(8).Substring(2,6).Trim();

				beginLineNumber++;
				if (routeID!="")
					break;
			}

			if (routeID=="")
			{
				string msgBasin="The route name is missing between line "+lineNumber.ToString()+
					" and line "+beginLineNumber.ToString()+".\r\nPlease fix before proceed.";
				Console.WriteLine(msgBasin);
				errorLogger.errorLogFileWriter(myPath, msgBasin);
				bValid=false;
			}
			else
			{
				try
				{
					myRouteTable.Add(routeID,routeID);
				}
				catch
				{
					string msgDup="The Route "+routeID+" between line "+lineNumber+
						" and line "+beginLineNumber+
						"\r\nalready exists somewhere before in this model.\r\nPlease change to a new name before proceed.";
					Console.WriteLine(msgDup);
					errorLogger.errorLogFileWriter(myPath, msgDup);
					bValid=false;
				}
			}
			lineNumber=lineNumber+(comment.Length-1);
			return bValid;
		}

		/// <summary>
		/// Needs the KK name and the field in columns 3–8 of the HC card, which is only tested for
		/// being non-empty; duplicates are keyed on the combine name.
		/// </summary>
		public bool CheckCombines(string componentBlock, ref int lineNumber)
		{
			int beginLineNumber=lineNumber;
			bool bValid=true;
			string combID="";
			string numID="";
			string nComment="\r\n";
			string[] comment;
			comment=StringSplitor(componentBlock,nComment);
			for (int i=0; i<comment.Length-1;i++)
			{
				if (comment[i].Length>1)
				{
					if (comment[i].Substring(0,2)=="KK")
						combID=comment[i].PadRight(8).Substring(2,6).Trim();
					else if (comment[i].Substring(0,2)=="HC")
						numID=comment[i].PadRight(8).Substring(2,6).Trim();
				}
				beginLineNumber++;
				if (combID!="" && numID!="")
					break;
			}

			if (combID=="")
			{
				string msgNameHc="The combine name is missing between line "+lineNumber.ToString()+
					" and line "+beginLineNumber.ToString()+".\r\nPlease fix before proceed.";
				Console.WriteLine(msgNameHc);
				errorLogger.errorLogFileWriter(myPath, msgNameHc);
				bValid=false;
			}
			else if (numID=="")
			{
				string msgNumHc="The combine number of Combine "+combID+
					" is missing\r\nbetween line "+lineNumber+
					" and line "+beginLineNumber+".\r\nPlease fix before proceed.";
				Console.WriteLine(msgNumHc);
				errorLogger.errorLogFileWriter(myPath, msgNumHc);
				bValid=false;
			}
			else
			{
				try
				{
					myCombineTable.Add(combID,combID);
				}
				catch
				{
					string msgDup="The Combine "+combID+" between line "+lineNumber+
						" and line "+beginLineNumber+
						"\r\nalready exists somewhere before in this model.\r\nPlease change to a new name before proceed.";
					Console.WriteLine(msgDup);
					errorLogger.errorLogFileWriter(myPath, msgDup);
					bValid=false;
				}
			}
			lineNumber=lineNumber+(comment.Length-1);
			return bValid;
		}

		/// <summary>
		/// Unlike basins and combines, the table is keyed on the DT ID with the KK name as value,
		/// so two diversions with the same DT ID are rejected even under different names, while one
		/// name used with two IDs passes.
		/// </summary>
		public bool CheckDiversions(string componentBlock, ref int lineNumber)
		{
			int beginLineNumber=lineNumber;
			bool bValid=true;
			string divertName="";
			string divertID="";
			string nComment="\r\n";
			string[] comment;
			comment=StringSplitor(componentBlock,nComment);
			for (int i=0; i<comment.Length-1;i++)
			{
				if (comment[i].Length>1)
				{
					if (comment[i].Substring(0,2)=="KK")
						divertName=comment[i].PadRight(8).Substring(2,6).Trim();
					else if (comment[i].Substring(0,2)=="DT")
						divertID=comment[i].PadRight(8).Substring(2,6).Trim();
				}
				beginLineNumber++;
				if (divertName!="" && divertID!="")
					break;
			}

			if (divertName=="")
			{
				string msgNameHc="The diversion name is missing between line "+lineNumber.ToString()+
					" and line "+beginLineNumber.ToString()+".\r\nPlease fix before proceed.";
				Console.WriteLine(msgNameHc);
				errorLogger.errorLogFileWriter(myPath, msgNameHc);
				bValid=false;
			}
			else if (divertID=="")
			{
				string msgNumHc="The diversion ID of Diversion "+divertName+
					" is missing\r\nbetween line "+lineNumber+
					" and line "+beginLineNumber+".\r\nPlease fix before proceed.";
				Console.WriteLine(msgNumHc);
				errorLogger.errorLogFileWriter(myPath, msgNumHc);
				bValid=false;
			}
			else
			{
				try
				{
					myDiversionTable.Add(divertID,divertName);
				}
				catch
				{
					string msgDup="The Diversion "+divertName+" between line "+lineNumber+
						" and line "+beginLineNumber+
						"\r\nalready exists somewhere before in this model.\r\nPlease change to a new name before proceed.";
					Console.WriteLine(msgDup);
					errorLogger.errorLogFileWriter(myPath, msgDup);
					bValid=false;
				}
			}
			lineNumber=lineNumber+(comment.Length-1);
			return bValid;
		}

		/// <summary>
		/// Keyed on the DR ID, so a second retrieval of the same ID in one deck fails. DR IDs are
		/// compared only with earlier retrievals, not with the DT IDs in the diversion table.
		/// </summary>
		public bool CheckRetrievals(string componentBlock, ref int lineNumber)
		{
			int beginLineNumber=lineNumber;
			bool bValid=true;
			string retrievalName="";
			string retrievalID="";
			string nComment="\r\n";
			string[] comment;
			comment=StringSplitor(componentBlock,nComment);
			for (int i=0; i<comment.Length-1;i++)
			{
				if (comment[i].Length>1)
				{
					if (comment[i].Substring(0,2)=="KK")
						retrievalName=comment[i].PadRight(8).Substring(2,6).Trim();
					else if (comment[i].Substring(0,2)=="DR")
						retrievalID=comment[i].PadRight(8).Substring(2,6).Trim();
				}
				beginLineNumber++;
				if (retrievalName!="" && retrievalID!="")
					break;
			}

			if (retrievalName=="")
			{
				string msgName="The retrieval name is missing between line "+lineNumber.ToString()+
					" and line "+beginLineNumber.ToString()+".\r\nPlease fix before proceed.";
				Console.WriteLine(msgName);
				errorLogger.errorLogFileWriter(myPath, msgName);
				bValid=false;
			}
			else if (retrievalID=="")
			{
				string msgNumDr="The retrieval ID of Retrieval "+retrievalName+
					" is missing\r\nbetween line "+lineNumber+
					" and line "+beginLineNumber+".\r\nPlease fix before proceed.";
				Console.WriteLine(msgNumDr);
				errorLogger.errorLogFileWriter(myPath, msgNumDr);
				bValid=false;
			}
			else
			{
				try
				{
					myRetrievalTable.Add(retrievalID,retrievalName);
				}
				catch
				{
					string msgDup="The Diversion "+retrievalID+" between line "+lineNumber+
						" and line "+beginLineNumber+
						"\r\nhas already been retrieved somewhere before in this model.\r\nPlease check the model before proceed.";
					Console.WriteLine(msgDup);
					errorLogger.errorLogFileWriter(myPath, msgDup);
					bValid=false;
				}
			}
			lineNumber=lineNumber+(comment.Length-1);
			return bValid;
		}

		/// <summary>
		/// Rewrites the file in place: all lines are read into memory before the same path is
		/// opened for writing. Shorter lines are padded with spaces to 80; longer ones lose
		/// trailing spaces and are not cut, so 85 characters ending in three spaces become 82,
		/// while one ending in ten spaces becomes 75 and is padded back to 80.
		/// </summary>
		public void CleanUpHecInput(string path)
		{
			string str="";
			string str2="";

			if (FileExist(path))
			{
				ArrayList aryList = new ArrayList();

				FileInfo fi=new FileInfo(path);
				StreamReader sr=fi.OpenText();

				while ((str=sr.ReadLine())!=null)
				{
					if (str.Length>80)
						str=str.TrimEnd(' ');
					while (str.Length<80)
						str+=" ";
					str2=str;
					aryList.Add(str2);
				}

				sr.Close();
				fi=null;

				// StreamWriter(path) truncates the existing file, and WriteLine ends each line
				// with the platform newline.
				StreamWriter sw=new StreamWriter(path);
				sw.Flush();
				for (int i=0;i<aryList.Count;i++)
					sw.WriteLine(aryList[i].ToString());
				sw.Close();
				sw=null;
			}
		}

		/// <summary>
		/// Allows up to 81 characters, one more than CleanUpHecInput pads to; the 1-based number of
		/// every longer line goes into one message, and the result is true when no line is too
		/// long.
		/// </summary>
		private bool CheckLineLength(string path)
		{
			string str="";
			bool matchFound = true;

			int lineCount=1;
			string errorCountList="";

			if (FileExist(path))
			{
				ArrayList aryList=new ArrayList();
				FileInfo fi=new FileInfo(path);
				StreamReader sr=fi.OpenText();
				while ((str=sr.ReadLine())!=null)
				{
					if (str.Length>81)
					{
						matchFound = false;
						aryList.Add(lineCount);
					}
					lineCount++;

				}
				for (int i=0; i<aryList.Count;i++)
					errorCountList=errorCountList+"Line "+aryList[i].ToString()+"\r\n";
				if (aryList.Count>0)
				{
					string msgLength="The length of the following lines in the selected model\r\nexceeds the 81 characters upper limit.\r\nPlease fix before proceed.\r\n\r\n"+errorCountList;
					Console.WriteLine(msgLength);
					errorLogger.errorLogFileWriter(myPath, msgLength);
				}

				sr.Close();
				sr=null;
				fi=null;
			}
		
			return matchFound;
		}


		/// <summary>
		/// Check there is a ZZ card in the model or not.
		/// </summary>
		/// <param name="path">HEC1 input file path.</param>
		/// <returns>A boolean value; true if the file has the ZZ card.</returns>
		public bool CheckZZCard(string path)
		{
			string str="";
			bool matchFound=false;
			if (FileExist(path))
			{
				FileInfo fi=new FileInfo(path);
				StreamReader sr=fi.OpenText();
				while ((str=sr.ReadLine())!=null)
				{
					if (str.Length>1)
					{
						if (str.Substring(0,2)=="ZZ")
							matchFound=true;
					}
				}
				sr.Close();
				sr=null;
				fi=null;
			}
			return matchFound;
		}


		/// <summary>
		/// Check if input file exists or not.
		/// </summary>
		/// <param name="path">Path of input file.</param>
		/// <returns>A boolean value. True if file exists and false otherwise.</returns>
		public bool FileExist(string path)
		{
			bool bExist = false;
			if (path=="")
			{
				string msgHECInputValidation="Hec1 input is required for this software.";
				Console.WriteLine(msgHECInputValidation);
				errorLogger.errorLogFileWriter(myPath, msgHECInputValidation);
			}
			else
			{
				FileInfo fi=new FileInfo(path);
				if (fi.Exists) 
					bExist=true;
				else
				{
					string msgFind="Input file specified not found. Try again.";
					Console.WriteLine(msgFind);
					errorLogger.errorLogFileWriter(myPath, msgFind);
				}
				fi=null;
			}
			return bExist;
		}


		/// <summary>
		/// Return a new file to be revised.
		/// </summary>
		/// <param name="name">Name of Hyd1 input file.</param>
		/// <returns>A new file name.</returns>
		public string GetNewFileName(string name)
		{
			int index=0;
			string newName="";
			// Splits at the extension's dot, so "a.b.dat" gives "a.b-new.dat"; a name without a dot
			// makes Substring throw.
			index = name.LastIndexOf(".");
			newName=name.Substring(0,index) + "-new" + name.Substring(index);
			return newName;
		}

		/// <summary>
		/// Return a log file name.
		/// </summary>
		/// <param name="name">Name of Hyd1 input file.</param>
		/// <returns>A log file name.</returns>
		public string GetLogFileName(string name)
		{
			int index=0;
			string newName="";
			// The last dot anywhere in the string is used, so a name with no dot makes Substring
			// throw.
			index = name.LastIndexOf(".");
			// The extension is dropped, e.g. "model.dat" gives "model-log.txt".
			newName=name.Substring(0,index) + "-log.txt";
			return newName;
		}


		/// <summary>
		/// This method parse a string from regular expression match.
		/// </summary>
		/// <param name="inString">Imput string.</param>
		/// <param name="split">Regular expression.</param>
		/// <returns>An array of parsed strings. </returns>
		public string[] StringSplitor(string inString, string split)
		{
			// split is a regular expression, not literal text; the CRLF the callers pass has no
			// special characters and matches as is. A trailing separator leaves an empty last
			// element.
			string[] outString;
			outString=Regex.Split(inString,split);
			return outString;
		}

		/// <summary>
		/// This method parse a string based on an array of character.
		/// </summary>
		/// <param name="inString">An input string.</param>
		/// <param name="split">An array of character.</param>
		/// <returns></returns>
		public string[] StringSplitor(string inString, char[] split)
		{
			// Splits at each listed character on its own, so adjacent separators give empty
			// elements.
			string[] outString;
			outString=inString.Split(split);
			return outString;
		}




	}
}
