using System;
using System.IO;

namespace Hec1HCAreaTool140Console
{
	/// <summary>
	/// Class to read summary table of HEC-1 output.
	/// </summary>
	public class  HecSummaryReader
	{
		private string mySummaryFile;

	    public static int COLUMNS		= 4;
		public static int colNAME		= 0;
		public static int colPEAK		= 1;
		public static int colTIME		= 2;
		public static int colAREA		= 3;

		public static int lenNAME		= 8;
		public static int lenPEAK		= 11;
		public static int lenTIME		= 8;
		public static int lenAREA		= 11;

		/// <summary>
		/// Default constructor.
		/// </summary>
		public HecSummaryReader(string name) 
		{
			mySummaryFile = name;
		}

		/// <summary>
		/// Find total number of rows in text file.
		/// </summary>
		/// <param name="name">A text file.</param>
		/// <returns>Total number of rows in text file.</returns>
		private int GetRows(string name)
		{
			int rows=0;

			// Counts lines with the same ReadLine rules used by GetTableData, so the row count
			// matches the loop there.
			FileInfo fi = new FileInfo(name);
			StreamReader sr = fi.OpenText();
			while (sr.ReadLine()!=null)
				rows++;
			sr.Close();
			sr=null;
			fi=null;
			return rows;
		}

		/// <summary>
		///  Get start index of selected summary table columns.
		/// </summary>
		/// <param name="line">string for one line in text file.</param>
		private int[] GetIndex(string line)
		{
			int[] colindex=new int[7];
			int[] index=new int[COLUMNS];

			// Each search starts just past the previous comma, so a missing comma yields -1 and
			// later searches restart from index 0.
			colindex[0]=line.IndexOf(",",0);
			colindex[1]=line.IndexOf(",",colindex[0]+1);
			colindex[2]=line.IndexOf(",",colindex[1]+1);
			colindex[3]=line.IndexOf(",",colindex[2]+1);
			colindex[4]=line.IndexOf(",",colindex[3]+1);
			colindex[5]=line.IndexOf(",",colindex[4]+1);
			colindex[6]=line.IndexOf(",",colindex[5]+1);

			// Fields start one character after their comma; the fourth field skips to the seventh
			// comma, passing over three columns.
			index[0]=colindex[0]+1;
			index[1]=colindex[1]+1;
			index[2]=colindex[2]+1;
			index[3]=colindex[6]+1;

			return index;
		}

		// Obselete, use for debugging
		private string GetTime()
		{
			string time="";
			return time;
		}

		/// <summary>
		/// Return selected summary table columns in two dimensional arrary.
		/// By default columns are name, peak values, peak time, and dranage area;
		/// </summary>
		/// <returns></returns>
		public string[,] GetTableData()
		{
			int i=0;

			FileInfo fi;
			StreamReader sr;
			string line="";
			int numRows=GetRows(mySummaryFile);
			int[] index;
			// One row per physical line, sized by a first full pass over the file; every line must
			// hold a table row or Substring throws.
			string[,] tableData = new string[numRows,COLUMNS];
		
			fi=new FileInfo(mySummaryFile);
			sr=fi.OpenText();
			while ((line = sr.ReadLine()) != null)
			{
					// Fixed widths are read from each comma start, so a line shorter than start
					// plus width throws ArgumentOutOfRangeException.
					index=GetIndex(line);
					tableData[i,colNAME]=line.Substring(index[0],lenNAME).Trim();
					tableData[i,colPEAK]=line.Substring(index[1],lenPEAK).Trim();
					tableData[i,colTIME]=line.Substring(index[2],lenTIME).Trim();
					tableData[i,colAREA]=line.Substring(index[3],lenAREA).Trim();
				
				i++;
			}
			sr.Close();
			sr=null;
			fi=null;

			return tableData;
		}

	}
}
