/*
 * Flattened view of a storage unit and the waste it holds: installation, waste, shipping and
 * tracking IDs, the batch, unit, site, zone and location with their descriptions, hazard data,
 * disposal route and a set of nullable timestamps. Quantity appears as display text HZ_Qty and as
 * HZ_QtyFigure, with HZ_NewQty, HZ_NewUOM and HZ_QtyHasChanged alongside for a change. Three UI
 * flags wrap private fields: IsMoving and IsVisible notify bindings through the base
 * ObservableObject, while UpdateParent never does.
 */
using HazMat.DataObjects.HelperObjects;
using MvvmHelpers;
using Newtonsoft.Json;
using System;
using System.ComponentModel;

namespace HazMat.DataObjects
{
	public class Storage_Xref_Waste : BaseDataObject, INotifyPropertyChanged
	{
		private bool isMoving;
		private bool isVisible;
		/// <summary>
		/// Starts true, so UpdateParent reads true until it is cleared.
		/// </summary>
		private bool updateParent = true;

		public string HZ_InstallationCode { get; set; }
		public string HZ_Waste { get; set; }
		public string HZ_ShippingID { get; set; }
		public string HZ_Trackingid { get; set; }
		public string HZ_Description { get; set; }
		public string HZ_Batch { get; set; }
		public string HZ_HazardClass { get; set; }
		public string HZ_Unit { get; set; }
		public string HZ_UnitDescription { get; set; }
		public string HZ_Clean { get; set; }
		public string HZ_Site { get; set; }
		public string HZ_SiteDescription { get; set; }
		public string HZ_Zone { get; set; }
		public string HZ_ZoneDescription { get; set; }
		public string HZ_Location { get; set; }
		public string HZ_UnitType { get; set; }
		public string HZ_TopHazard { get; set; }
		public string HZ_LotNumber { get; set; }
		public string HZ_DisposalRoute { get; set; }
		public string HZ_GPS { get; set; }
		public DateTime? HZ_DateTimeCompliance { get; set; }
		public DateTime? HZ_DateTimeOldest { get; set; }
		public DateTime? HZ_DateTimeCleaned { get; set; }
		public DateTime? HZ_DateTimeActive { get; set; }
		public DateTime? HZ_DateTimeLastSeen { get; set; }
		public DateTime? HZ_DateTimeCreated { get; set; }
		public DateTime? HZ_OriginalDate { get; set; }
		public byte[] HZ_UNImage { get; set; }
		/// <summary>
		/// Text form of the quantity. HZ_QtyFigure below holds the same amount as a number when one
		/// is known.
		/// </summary>
		public string HZ_Qty { get; set; }
		public string HZ_UOM { get; set; }
		public decimal? HZ_QtyFigure { get; set; }
		public string HZ_NewUOM { get; set; }
		public decimal? HZ_NewQty { get; set; }
		/// <summary>
		/// A plain auto-property, so setting it raises no change notification.
		/// </summary>
		public bool HZ_QtyHasChanged { get; set; }
		public string HZ_IsHazardous { get; set; }
		public DateTime? HZ_DateTimeShipped { get; set; }
		public DateTime? HZ_DateTimeDisposed { get; set; }
		public string MoveError { get; set; }
		public bool HasError { get; set; }
		public string HZ_Campaign { get; set; }
		public int? HZ_Seq { get; set; }

		/// <summary>
		/// Raises PropertyChanged only when the value actually changes, so setting it to its
		/// current value does not refresh bindings.
		/// </summary>
		public bool IsMoving
		{
			get { return isMoving;  }
			set
			{
				if (isMoving != value)
				{
					isMoving = value;
					OnPropertyChanged(nameof(IsMoving));
				}
			}
		}

		/// <summary>
		/// The equality check only avoids a redundant write; no PropertyChanged is raised, so bound
		/// views do not see changes here.
		/// </summary>
		public bool UpdateParent
		{
			get { return updateParent; }
			set
			{
				if (updateParent != value)
				{
					updateParent = value;
				}
			}
		}

		/// <summary>
		/// Like IsMoving, it notifies only on a real change. It starts false, since its field is
		/// not initialised.
		/// </summary>
		public bool IsVisible
		{
			get { return isVisible; }
			set
			{
				if (isVisible != value)
				{
					isVisible = value;
					OnPropertyChanged(nameof(IsVisible));
				}
			}
		}
    }
}
