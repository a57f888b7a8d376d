namespace Hec1HCAreaTool140Console
{
	/// <summary>
	/// Combine is a hydrologic component of a HEC-1 Model.  
	/// This hydrologic component takes combine hydrographs from 
	/// subbasins upstream.  Combines can also take a combined 
	/// hydrograph from another Combine component.
	/// </summary>
	public class Combine : HydroComponent
	{
		/// <summary>
		/// This is the NQ count from the HC card, and it sets how many entries
		/// GetCombineSubBasinPool pops off the main stack.
		/// </summary>
		private int myNumber; // Integer representing the number of subbasins (or components) combined
		/// <summary>
		/// This shadows the base name field; SetCombineName changes only this copy, not what
		/// GetName returns.
		/// </summary>
		private string myName; // Identifying Hec-1 card.  (Basin ID)

		/// <summary>
		/// Combine component constructor
		/// </summary>
		/// <param name="name">Basin Identifier(ID)</param>
		public Combine(string name):base(name)
		{
			myName = name;
		}

		/// <summary>
		/// Combine component constructor
		/// </summary>
		/// <param name="name">Combine component name (ID)</param>
		/// <param name="number">Number of hydrographs to combine</param>
		public Combine(string name, int number):base(name)
		{
			myName = name;
			myNumber = number;

		}

		/// <summary>
		/// Method to set the number of hydrographs that are to be combined.
		/// This is referred to as NQ in the HEC-1 manual.
		/// </summary>
		/// <param name="number">Number of subbasins to combine (including combine components).  This is referred to as NQ in the HEC-1 documentation</param>
		public void SetCombineNumber(int number)
		{
			myNumber = number;
		}

		/// <summary>
		/// Method to get the number of hydrographs that are to combined.
		/// </summary>
		/// <returns>Number of components combined</returns>
		public int GetCombineNumber()
		{
			return myNumber;
		}

		/// <summary>
		/// Method to set the component name.  This name will be written out to the HEC-1 input file.
		/// </summary>
		/// <param name="name">Basin identifier</param>
		public void SetCombineName(string name)
		{
			myName = name;
		}

		/// <summary>
		/// Method to get the component name
		/// </summary>
		/// <returns>Component name (Basin identifier)</returns>
		public string GetCombineName()
		{
			return myName;
		}

	}



}
