using System;

namespace HazMat.DataObjects.HelperObjects {
	/// <summary>
	/// One history row per action, derived from EventArgs so it can be passed straight to event
	/// handlers.
	/// </summary>
	public class System_History_Records:EventArgs
	{
		public string ActType_DESC { get; set; }

		public string ActCodes_DESC { get; set; }

		/// <summary>
		/// Nullable, so a history row may carry no original date.
		/// </summary>
		public DateTime? HZ_OriginalDate { get; set; }

		public string HZ_SiteCreated { get; set; } //  varchar(10)  Yes           

		public string HZ_ZoneCreated { get; set; } //  varchar(10)  Yes           
		public string HZ_Project { get; set; }//  varchar(20)  Yes           
		public string HZ_Waste { get; set; } //  varchar(35)  Yes           
		public string HZ_Order { get; set; } //  varchar(20)  Yes           
		public string HZ_LotNumber { get; set; } //  varchar(5)   Yes           
		public string HZ_Sample { get; set; } //  varchar(20)  Yes           
		public string HZ_EWCCode { get; set; } //  char(8)      Yes           
		public string HZ_IsHazardous { get; set; } //  char(1)      Yes           
		public string Waste_DESC  { get; set; }     
		public string HZ_TrackingID { get; set; } //  varchar(20)  Yes           
		public string HZ_SourceObject { get; set; } //  varchar(40)  Yes           
		/// <summary>
		/// Source and target quantities are nullable floats, so a missing quantity stays null
		/// rather than zero.
		/// </summary>
		public double?  HZ_SourceQty { get; set; } //  float        Yes           
		public string HZ_TargetObject { get; set; } //  varchar(40)  Yes           
		public double? HZ_TargetQty { get; set; } //  float        Yes           
		public string HZ_InUnit { get; set; } //  varchar(40)  Yes           
		public string HZ_Site { get; set; } //  varchar(20)  Yes           
		public string HZ_RowCreatedBy { get; set; } //  varchar(10)  Yes           
		public string HZ_AuditUserName { get; set; } //  varchar(35)  Yes           
		/// <summary>
		/// Held as text, not DateTime, so no date parsing happens on this record.
		/// </summary>
		public string HZ_AuditDateTimeStamp { get; set; } //  varchar(20)  Yes           
		public string HZ_Comment { get; set; }//  text         Yes           
		
		/// <summary>
		/// Unlike the other HZ_ fields this one has no column note beside it.
		/// </summary>
		public string HZ_FullName { get; set; } 
	}
}
