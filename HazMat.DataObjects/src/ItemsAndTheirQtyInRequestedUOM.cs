/*
 * One tracking ID's waste quantity in its original unit of measure, next to the shipping unit of
 * measure, a conversion factor and the total per waste. Every value, including the numeric ones,
 * is carried as a string.
 */
using HazMat.DataObjects.HelperObjects;
using MvvmHelpers;
using Newtonsoft.Json;
using System.ComponentModel;

namespace HazMat.DataObjects
{
	public class ItemsAndTheirQtyInRequestedUOM : BaseDataObject, INotifyPropertyChanged
	{
		public string HZ_TrackingID { get; set; }
		public string HZ_Waste { get; set; }
		public string ShippingUOM { get; set; }
		public string HZ_OriginalUOM { get; set; }
		public string HZ_QTY { get; set; }
		public string TotalQtyPerWaste { get; set; }
		public string ConvFactor { get; set; }
    }
}
