/*
 * Ties HZP_USEPA_Waste_Array records to the shared base store, overriding only the identifier
 * string and adding no queries of its own.
 */
using Microsoft.WindowsAzure.MobileServices;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
	public class HZP_USEPA_Waste_ArrayStore: BaseStore<HZP_USEPA_Waste_Array>, IHZP_USEPA_Waste_ArrayStore
	{
		public override string identifier
		{
			get{ return "HZP_USEPA_Waste_Array"; }
		}
	}
}
