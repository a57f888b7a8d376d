using System;
using System.Collections;

namespace Hec1HCAreaTool140Console
{
	/// <summary>
	/// Base class for the hydrographic components of a HEC-1 model.
	/// </summary>
	public abstract class HydroComponent
	{
		private string myName; //name of hydro component
		protected double myArea; //acres
		private string myKKBlock;
		protected ArrayList myBsnPool; // List of subbasins that are upstream of this component
	

		/// <summary>
		/// Hydro Component constructor
		/// </summary>
		/// <param name="name">Hydro Component name</param>
		public HydroComponent(string name)
		{
			myName = name;
			myArea = 0.0;
			myKKBlock="";
			myBsnPool = new ArrayList();
		}

		/// <summary>
		/// Method to set the name of the Hydro Component
		/// </summary>
		/// <param name="name">Hydro Component name</param>
		public void SetName(string name)
		{
			myName = name;
		}

		/// <summary>
		/// Method to return the name of the Hydro Component
		/// </summary>
		/// <returns>Name of component</returns>
		public string GetName()
		{
			return myName;
		}

		/// <summary>
		/// Method to set the area of the Hydro Component
		/// </summary>
		/// <param name="area">Area of the component in acres</param>
		public void SetArea(double area)
		{
			myArea = area;
		}

		/// <summary>
		/// Method to return the area of the Hydro Component
		/// NOTE: If the Hydro Component is a basin, returns the area of the basin (in acres).
		/// If the Hydro Component is a operation (e.g. ROUTING, COMBINE) returns the summation
		/// of the basin areas upstream of the component (in acres)
		/// </summary>
		public double GetArea()
		{
			return myArea;
		}

		/// <summary>
		/// Method to return the area of the Hydro Component from a given ArrayList of SubBasins 
		/// NOTE: If the Hydro Component is a basin, returns the area of the basin (in acres).
		/// If the Hydro Component is a operation (e.g. ROUTING, COMBINE) returns the summation
		/// of the basin areas upstream of the component (in acres)
		/// </summary>
		public double GetArea(ArrayList bsnPool)
		{
			// This local shadows the myArea field, so this overload never reads or changes the
			// stored area.
			double myArea = 0.0;
			ArrayList alreadyAdd = new ArrayList();
			
			for(int i = 0; i < bsnPool.Count; i ++)
			{
				if(!alreadyAdd.Contains(bsnPool[i]))
				{
					alreadyAdd.Add(bsnPool[i]);
					// The same subbasin can reach this list more than once through different
					// paths, as when a diversion and its retrieval both carry it, so each one is
					// counted only once; two basins of 120 and 80 acres give 200 acres even if the
					// 80-acre one appears twice.
					myArea = myArea + ((SubBasin)bsnPool[i]).GetBasinArea();
				}
			}
			alreadyAdd = null;
			return myArea;

		}
		/// <summary>
		/// Method to set the string that represents the KK Block in the input file
		/// </summary>
		public void SetKKBlock(string KKcard)
		{
			myKKBlock = KKcard;
		}

		/// <summary>
		/// Method to get the string that represents the KK Block in the input file 
		/// </summary>
		/// <returns></returns>
		public string GetKKBlock()
		{
			return myKKBlock;
		}

		/// <summary>
		/// Method to add the subbasins of the given component to the basin pool
		/// of this component.
		/// </summary>
		public void SetBasinPool(HydroComponent comp)
		{
			string type = comp.GetComponentType();

			if (type == "SUBBASIN")
			{
				// A subbasin stands for itself in the pool, while any other component hands over
				// the subbasins it has already gathered, so pools only ever hold SubBasin objects.
				myBsnPool.Add(((SubBasin)comp));
			}
			else
			{
				ArrayList pool = comp.GetBasinPool();
				for (int i = 0; i < pool.Count; i++)
				{
					myBsnPool.Add(pool[i]);
				}
				pool = null;
			}
		}

		/// <summary>
		/// Set the subbasin pool for certain hydrocomponent
		/// </summary>
		/// <param name="bsnPool"></param>
		public void SetBasinPool(ArrayList bsnPool)
		{
			// The list is stored by reference, not copied, so later changes to it show up in this
			// component as well.
			myBsnPool = bsnPool;
		}

		/// <summary>
		/// Method to return basin pool that contained by this hydrocomponent
		/// </summary>
		/// <returns></returns>
		public ArrayList GetBasinPool()
		{
			return myBsnPool;
		}

		/// <summary>
		/// Method to return what type of component this is
		/// All caps.  
		/// e.g. BASIN, SUBBASIN, COMBINE, ROUTE, DIVERT
		/// </summary>
		/// <returns></returns>
		public string GetComponentType()
		{
			int index = 0;
            string myType = "";
			
			// The type name comes back namespace-qualified, so everything up to the first dot is
			// dropped; for example "Hec1HCAreaTool140Console.SubBasin" gives "SUBBASIN".
			myType = this.GetType().ToString();
			index = myType.IndexOf(".");
			myType = myType.Substring(index + 1).ToUpper();
			
			return myType;
		}




	}
}
