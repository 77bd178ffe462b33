/*
 * Holds a unit id, its original UOM and a nullable quantity.
 */
namespace HazMat.DataObjects.HelperObjects {
	public class cContainerQty
	{
		public string HZ_Unit { get; set; }

		public string HZ_OriginalUOM { get; set; }
		public decimal? HZ_Qty { get; set; }

		}
	}
