/*
 * Sub-basin component holding a name and an area value; the name is passed to HydroComponent and
 * also kept here, where SetBasinName changes only this copy.
 */
namespace Hec1HCAreaTool140Console
{
	/// <summary>
	/// Summary description for SubBasin.
	/// </summary>
	public class SubBasin:HydroComponent
	{
		private string myBasinName;
		/// <summary>
		/// Stays 0 when the one-argument constructor is used, until SetBasinArea is called.
		/// </summary>
		private double myBasinArea;

		public SubBasin(string name) : base(name) 
		{
			myBasinName=name;
		}

		public SubBasin(string name, double area) : base(name) 
		{
			myBasinName=name;
			myBasinArea=area;
		}
		public void SetBasinName(string name)
		{
			myBasinName=name;
		}

		public string GetBasinName()
		{
			return myBasinName;
		}

		public void SetBasinArea(double area)
		{
			myBasinArea=area;
		}

		public double GetBasinArea()
		{
			return myBasinArea;
		}
	}
}
