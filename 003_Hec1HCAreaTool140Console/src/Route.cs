/*
 * Route component that passes its name to HydroComponent and also keeps it here, where
 * SetRouteName changes only this copy.
 */
namespace Hec1HCAreaTool140Console
{
	/// <summary>
	/// Summary description for Route.
	/// </summary>
	public class Route: HydroComponent
	{
		private string myRteName;

		public Route(string name) : base(name)
		{
			myRteName=name;
		}
		public void SetRouteName(string name)
		{
			myRteName=name;
		}

		public string GetRouteName()
		{
			return myRteName;
		}
	}
}
