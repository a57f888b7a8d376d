using System;
using System.IO;
using System.Collections;

namespace Hec1HCAreaTool140Console
{
	/// <summary>
	/// Class that executes calculations
	/// </summary>
	public class HecInputReader
	{

		/// <summary>
		/// Components are pushed in file order, and a null entry marks the point where a retrieval
		/// re-enters the flow; the matching diversion sits on myDiversionStack.
		/// </summary>
		private Stack myStack; // Main Stack to hold the hydrographic components
		private Stack myDiversionStack; // Stack to hold Diversions if a retrieval is used
		/// <summary>
		/// This is keyed by DT card ID; a repeated ID throws when the second diversion is added.
		/// </summary>
		private Hashtable myRetrievalHashTable; // holds retrieval components
		/// <summary>
		/// This is keyed by combine name and maps to its area in acres; a repeated name throws when
		/// it is added.
		/// </summary>
		private Hashtable myCombineHashTable;	
		private string myPath; // path to the hec-1 input file
		private HecUtility myUtil; // hec utility class
		private HecInputWriter myWriter; // hec input writer class
		private bool myCheck; // check process
		private bool myLog; // log file

        ErrorLogFileCreator errorLogger = new ErrorLogFileCreator();

		/// <summary>
		/// Class that executes calculations
		/// </summary>
		public HecInputReader(string path, bool bnlCheck, bool bnlLog)
		{
			myPath = path;
			myCheck = bnlCheck;
			myLog = bnlLog;
			myUtil = new HecUtility();
			myWriter = new HecInputWriter(path);
			myStack = new Stack();
			myDiversionStack = new Stack();
			myRetrievalHashTable = new Hashtable();
			myCombineHashTable = new Hashtable();

		}

		/// <summary>
		/// Method that executes the process of storing and calculating
		/// the drainage area upstream from each Hydrographic Component.
		/// </summary>
		public void ProcessHecInput()
		{
			string line = ""; // reads in one record of the inputfile at a time.
			// Reading starts from the staged file that CleanupHCArea wrote, and if that file does
			// not exist nothing is processed at all.
			string cleanedUpHecInputPath = myUtil.GetNewFileName(myPath); // creates 'stage1' name for the cleaned up input file
			FileInfo file; // hec-1 input
			StreamReader r; // hec-1 input StreamReader

			if (myUtil.FileExist(cleanedUpHecInputPath))
			{
				//opens the 'stage1' input file
				file = new FileInfo(cleanedUpHecInputPath);
				r = file.OpenText();

				//reads the stage1 inputfile until the end is reached.
				while ((line = r.ReadLine()) != null)
				{
					if (line.Length > 1) // skip all lines that are <= 2 total chars wide
					{
						// Everything after the ZZ card is ignored.
						if (line.Substring(0, 2) == "ZZ")
						{
							break;
						}
						else if (line.Substring(0, 2) == "KK")
						{
							KKBlockProcessor(line, r);
						}
					}

				}

				r.Close();
				r = null;

				// using the combine areas collected, writes out the new drainage area HC file.
                HecInputWriter writer = new HecInputWriter(myPath, myCombineHashTable);

				writer.NewInputWriter();

				file = null;

			}
		}


		/// <summary>
		/// Method that processes a KK block from the input file
		/// </summary>
		private void KKBlockProcessor(string kkLine, StreamReader reader)
		{
			string line = "";
			string nextLines = "";
			char[] letters = new Char[2];
			HecUtility.HydroType type = HecUtility.HydroType.None; // set to none by default
			string kkBlock = kkLine + "\r\n"; // store the full KKBlock in here for future use
			bool isEndOfKK = false;
            

			// The first two characters of each next line have already been consumed by
			// reader.Read, so they are put back in front of the rest of the line. The null test
			// never succeeds once nextLines is prepended, so the block ends only through
			// isEndOfKK, which the end of the file also sets.
			while ((line = nextLines + reader.ReadLine()) != null && !isEndOfKK)
			{
				
				kkBlock = kkBlock + line + "\r\n";

				// The component type is decided by the first recognized card after KK; any cards
				// after that are only collected into the block.
				if (type == HecUtility.HydroType.None) // only look for the first item after KK Block
				{
					if (line.Length > 1)
					{
						if (line.Substring(0, 2) == "BA")
						{
							type = HecUtility.HydroType.Basin;
						}
						else if (line.Substring(0, 2) == "HC")
						{
							type = HecUtility.HydroType.Combine;
						}
						else if (line.Substring(0, 2) == "DT")
						{
							type = HecUtility.HydroType.Divert;
						}
						else if (line.Substring(0, 2) == "DR")
						{
							type = HecUtility.HydroType.Retrieval;
						}
						else if (line.Substring(0, 2) == "RD" || 
							line.Substring(0, 2) == "RN" || 
							line.Substring(0, 2) == "RK" || 
							line.Substring(0, 2) == "RM" || 
							line.Substring(0, 2) == "RT" || 
							line.Substring(0, 2) == "RS" || 
							line.Substring(0, 2) == "RC")
						{
							type = HecUtility.HydroType.Route;
						}
					}
				}

				// Peeking two characters ahead is how the block finds where it ends; KK, ZZ, EC or
				// the end of the file stops it, but the peeked text is carried into line on the next pass.
                nextLines = new string(letters, 0, reader.Read(letters, 0, 2)); // gets next 2 letter block
                
                if (nextLines == "KK" || nextLines == "ZZ" || nextLines == "EC" || nextLines == "")
                    isEndOfKK = true;

				
            }

			if (type == HecUtility.HydroType.Basin)
			{
				CreateBasin(kkBlock);
			}
			else if (type == HecUtility.HydroType.Route)
 			{ 
				CreateRoute(kkBlock); 
			}
			else if (type == HecUtility.HydroType.Combine)
			{
				CreateCombine(kkBlock);
			}
			else if (type == HecUtility.HydroType.Divert)
			{
				CreateDiversion(kkBlock);
			}
			else if (type == HecUtility.HydroType.Retrieval)
			{
				CreateRetrieval(kkBlock);
			}
			
			// A KK line that ended this block starts the next block right away through recursion,
			// so the nesting gets deeper with each consecutive KK block.
			if (line.Length > 1)
			{
				if (line.Substring(0, 2) == "KK")
				{
					KKBlockProcessor(line, reader);
				}
			}
			
		}

		/// <summary>
		/// Method to create a Basin Hydrographic Component and store it on the Main Stack
		/// </summary>
		/// <param name="kkBlock">String that represents the KK Block from the input file</param>
		public void CreateBasin(string kkBlock)
		{
			string myBasinName = "";
			double myBasinArea = 0.0;
			string delim = "\r\n";

			string[] tokens = myUtil.StringSplitor(kkBlock, delim);
			
			for (int i = 0; i < tokens.Length - 1; i++)
			{

				if (tokens[i].Length > 1)
				{
					if (tokens[i].Substring(0, 2) == "KK")
					{
						// Card fields are fixed-width: the ID sits in columns 3 through 8, and a
						// line shorter than 8 characters is padded with blanks first.
						myBasinName = tokens[i].PadRight(8).Substring(2, 6).Trim();
					}
					else if (tokens[i].Substring(0, 2) == "BA")
					{
						// The BA area is read from the first 6-wide field and converted with a
						// dot as the decimal point; text that is not a number throws.
						myBasinArea = System.Convert.ToDouble(tokens[i].PadRight(8).Substring(2, 6).Trim(), System.Globalization.CultureInfo.InvariantCulture);
					}
				}

				// The loop stops early only once both the name and a nonzero area have been found;
				// it runs to tokens.Length - 1 because the last token after the trailing delimiter
				// is empty.
				if (myBasinName != "" && myBasinArea != 0)
					break;

			}

			HydroComponent hydroComponent;
			
			// store kk block with all the relevant data within it to a subbasin object
			hydroComponent = new SubBasin(myBasinName, myBasinArea);
			hydroComponent.SetKKBlock(kkBlock);

			myStack.Push(hydroComponent);
			myWriter.LogFileWriter(hydroComponent, HecUtility.HydroType.Basin, myCheck, myLog);

			hydroComponent = null;
		}

		/// <summary>
		/// Method to create Routing Hydrographic Component and store it on the Main Stack
		/// </summary>
		/// <param name="kkBlock">String that represents the KK Block from the input file</param>
		public void CreateRoute(string kkBlock)
		{
			string myRouteName = "";
			string delim = "\r\n";

			string[] tokens = myUtil.StringSplitor(kkBlock, delim);
			
			for (int i = 0; i < tokens.Length - 1; i++)
			{
				if (tokens[i].Length > 1)
				{
					if (tokens[i].Substring(0, 2) == "KK")
					{
						myRouteName = tokens[i].PadRight(8).Substring(2, 6).Trim();
					}
				}

				if (myRouteName != "")
					break;
			}
		
			HydroComponent hydroComponent;
			
			// store kk block with all the relevant data within it to a route object
			hydroComponent = new Route(myRouteName);
			hydroComponent.SetKKBlock(kkBlock);

			if (myStack.Count != 0)
			{

				// A null entry means a retrieval came just before, so the upstream flow is the
				// diverted pool taken from myDiversionStack.
				object obj = myStack.Pop();

				if (obj != null)
				{
					HydroComponent CompUpstream = (HydroComponent) obj;
					
					((Route)hydroComponent).SetBasinPool(CompUpstream);
				}
				else
				{

					Diversion div = (Diversion) myDiversionStack.Pop();
					((Route)hydroComponent).SetBasinPool(div);
				}
			
			}
				
			myStack.Push(hydroComponent);
			myWriter.LogFileWriter(hydroComponent, HecUtility.HydroType.Route, myCheck, myLog);

			hydroComponent = null;
		}

		/// <summary>
		/// Method to create Combine Hydrographic Component and store it on the Main Stack
		/// </summary>
		/// <param name="kkBlock">String that represents the KK Block from the input file</param>
		public void CreateCombine(string kkBlock)
		{
			int myCombineNumber = 0;
			string myCombineName = "";
			string delim = "\r\n";

			string[] tokens = myUtil.StringSplitor(kkBlock, delim);

			// break up kkBlock by looking for the delimiter '\r'
			for (int i = 0; i < tokens.Length - 1; i++)
			{
				if (tokens[i].Length > 1)
				{
					if (tokens[i].Substring(0, 2) == "KK")
					{
						myCombineName = tokens[i].PadRight(8).Substring(2, 6).Trim();
					}
					else if (tokens[i].Substring(0, 2) == "HC")
					{
						// NQ has to fit in Int16; a value of zero or a missing one means nothing
						// is popped.
						myCombineNumber = System.Convert.ToInt16(tokens[i].PadRight(8).Substring(2, 6).Trim());
					}
				}

				if (myCombineName != "" && myCombineNumber != 0)
					break;
			}

			HydroComponent hydroComponent;


			hydroComponent = new Combine(myCombineName, myCombineNumber);

			ArrayList subBasinPool = GetCombineSubBasinPool(hydroComponent, myStack, myDiversionStack);
			
			// The area is totalled over distinct subbasins, so one that reaches the combine by two
			// paths is counted only once.
			double newArea = ((Combine)hydroComponent).GetArea(subBasinPool);
			((Combine)hydroComponent).SetArea(newArea);

			((Combine)hydroComponent).SetBasinPool(subBasinPool);
			hydroComponent.SetKKBlock(kkBlock);

            // stores the new combine area keyed by the combine name
            myCombineHashTable.Add(myCombineName, ((Combine)hydroComponent).GetArea());

			myStack.Push(hydroComponent);
			myWriter.LogFileWriter(hydroComponent, HecUtility.HydroType.Combine, myCheck, myLog);

			hydroComponent = null;

		}

		/// <summary>
		/// Method to create Divert Hydrographic Component and store it on the Main Stack
		/// </summary>
		/// <param name="kkBlock">String that represents the KK Block from the input file</param>
		public void CreateDiversion(string kkBlock)
		{
			string myDivName = "";
			string myDivID = "";
			string delim = "\r\n";

			string[] tokens = myUtil.StringSplitor(kkBlock, delim);
			for (int i = 0; i < tokens.Length - 1; i++)
			{
				if (tokens[i].Length > 1)
				{
					if (tokens[i].Substring(0, 2) == "KK")
					{
						myDivName = tokens[i].PadRight(8).Substring(2, 6).Trim();
					}
					else if (tokens[i].Substring(0, 2) == "DT")
					{
						myDivID = tokens[i].PadRight(8).Substring(2, 6).Trim();
					}
				}

				if (myDivName != "" && myDivID != "")
					break;
			}


			HydroComponent hydroComponent;
			hydroComponent = new Diversion(myDivName, myDivID);

			// The diversion takes over the pool of whatever was upstream and then goes back on the
			// main stack, so the downstream flow still counts those subbasins.
			if (myStack.Count != 0)
			{
				object obj = myStack.Pop();

				if (obj != null)
				{
					HydroComponent CompUpstream = (HydroComponent) obj;
					
					((Diversion)hydroComponent).SetBasinPool(CompUpstream);
				}
				else
				{

					Diversion div = (Diversion) myDiversionStack.Pop();
					((Diversion)hydroComponent).SetBasinPool(div);
				}
			
			}
				
			// Adds ID and divName to retrieval Hashtable.
			myRetrievalHashTable.Add(myDivID, hydroComponent);
			hydroComponent.SetKKBlock(kkBlock);

			myStack.Push(hydroComponent);
			myWriter.LogFileWriter(hydroComponent, HecUtility.HydroType.Divert, myCheck, myLog);
			hydroComponent = null;
		}

		/// <summary>
		/// Method to process the DiversionRetrieval KK Block from the input file 
		/// </summary>
		/// <param name="kkBlock">String that represents the KK Block from the input file</param>
		public void CreateRetrieval(string kkBlock)
		{
			// pushes a null value onto the stack so that when you need to pop it off when retrieving 
			// it signals the stack that we are finished with a tributary section
			myStack.Push(null);

			string myDivName = "";
			string myDivID = "";
			string delim = "\r\n";

			string[] tokens = myUtil.StringSplitor(kkBlock, delim);
			for (int i = 0; i < tokens.Length - 1; i++)
			{
				if (tokens[i].Length > 1)
				{
					if (tokens[i].Substring(0, 2) == "KK")
					{
						myDivName = tokens[i].PadRight(8).Substring(2, 6).Trim();
					}
					else if (tokens[i].Substring(0, 2) == "DR")
					{
						myDivID = tokens[i].PadRight(8).Substring(2, 6).Trim();
					}
				}

				if (myDivID != "" && myDivName != "")
					break;
			}
            
            // searches the hashtable that contains diversion information that was originally
            // constructed in 'CreateDiversion'
            Diversion div = (Diversion)myRetrievalHashTable[myDivID];
            if (div == null)
            {
                string errorMsg = "There is no Diversion " + myDivID + " upstream of Retrieval " + myDivName +",\r\nplease check the model and try again";
                Console.WriteLine(errorMsg);

                errorLogger.errorLogFileWriter(myPath, errorMsg);


                // A retrieval with no matching diversion stops the whole run with exit code 1, after
                // the message is logged.
                Environment.Exit(1);

            }
            else
            {
                myDiversionStack.Push(div);
                myWriter.LogFileWriter(div, HecUtility.HydroType.Retrieval, myCheck, myLog);

            }
		}

		/// <summary>
		/// Method to create a Basin pool for a combine component.
		/// This method is called when a combine is created.
		/// </summary>
		/// <param name="combine">Combine component being constructed</param>
		/// <param name="regStack">Stack the holds the input data</param>
		/// <param name="divStack">Stack for the stuff diverted from the main stack</param>
		/// <returns>A list of subbasins that are contained in the combine component</returns>
		private ArrayList GetCombineSubBasinPool(HydroComponent combine, Stack regStack, Stack divStack)
		{
			ArrayList returnedSubBasinList = new ArrayList();
			int myCombineNum = ((Combine)combine).GetCombineNumber();

			// Iterate through the main stack and find items matching the number of 
			// subbasins that are to be combined.
			for (int i = 0; i < myCombineNum; i++)
			{
				if (regStack.Count != 0)
				{
					// pops off the next item on the stack.  This can be a retrieval
					// or another HydroComponent.
					object obj = regStack.Pop();

					// This condition means that we have popped off a retrieval and 
					// need to use the div stack to find the hydrocomponents that make
					// up the combine.
					if (obj == null)
					{
						// Each null marker pairs with one diversion pushed by CreateRetrieval, in
						// last-in, first-out order.
						HydroComponent comp = (HydroComponent) divStack.Pop();
						ArrayList spPool = comp.GetBasinPool();

						for (int j = 0; j < spPool.Count; j++)
						{
							returnedSubBasinList.Add(spPool[j]);
						}
						spPool = null;
						comp = null;
					}
						// pops a component off the top off the stack.  Below that code,
						// the component is checked to see if it is a subbasin, new subbasin is added
						// to the combine subbasin list, if not we go through the subbasin list of 
						// the current picked component and adds the subbasins within it to the 
						// combine componenet.
					else
					{
						HydroComponent comp = (HydroComponent) obj;
						string isSubBasin = comp.GetComponentType();

						if (isSubBasin == "SUBBASIN")
						{
							returnedSubBasinList.Add(((SubBasin)comp));
						}
						else
						{
							ArrayList spPool = comp.GetBasinPool();

							for (int j = 0; j < spPool.Count; j++)
							{
								returnedSubBasinList.Add(spPool[j]);
							}
							spPool = null;
						}
						comp = null;
					}

				}
			}
			return returnedSubBasinList;
		}
	}
}
