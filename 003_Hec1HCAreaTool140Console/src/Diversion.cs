namespace Hec1HCAreaTool140Console
{
	/// <summary>
	/// Class for hydrographic component manipulating diversion and retrieval.
	/// </summary>
	public class Diversion : HydroComponent
	{
		private string myDivName;
		/// <summary>
		/// This is the DT card identifier; CreateRetrieval finds this diversion by matching the DR
		/// card ID against it.
		/// </summary>
		private string myDivID;

		/// <summary>
		/// Diversion Class Constructor.
		/// Give diversion component name.
		/// </summary>
		/// <param name="name"></param>
		public Diversion(string name):base(name)
		{
			// The name is also kept in the base class, so GetName and GetDivName return the same
			// value unless SetDivName is used.
			myDivName = name;
		}

		/// <summary>
		/// Diversion Class Constructor.
		/// Give diversion component name and ID.
		/// </summary>
		/// <param name="name"></param>
		public Diversion(string name, string ID):base(name)
		{
			myDivName = name;
			myDivID = ID;
		}

		/// <summary>
		/// Set divert component name.
		/// </summary>
		/// <param name="name"></param>
		public void SetDivName(string name)
		{
			myDivName = name;
		}

		/// <summary>
		/// Get diversion component name.
		/// </summary>
		/// <returns></returns>
		public string GetDivName()
		{
			return myDivName;
		}

		/// <summary>
		/// Set diversion component ID.
		/// </summary>
		/// <param name="ID"></param>
		public void SetDivID(string ID)
		{
			myDivID = ID;
		}

		/// <summary>
		/// Get diversion component ID.
		/// </summary>
		/// <returns></returns>
		public string GetDivID()
		{
			return myDivID;
		}
	}
}
