/*
 * Pairs a nuclide from the nuclide list with its optional initial activity.
 */
using Newtonsoft.Json;
using System.ComponentModel;
using MvvmHelpers;

namespace HazMat.DataObjects
{
	public class ItemNuclide : BaseDataObject, INotifyPropertyChanged
	{
		public HZT_Nuclide_List HZ_Nuclide { get; set; }
		public decimal? HZ_InitialActivity { get; set; }
	}
}
