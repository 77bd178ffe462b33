/*
 * Holds one history row as settable properties: an activity code, source and target objects with
 * quantities, a site, a comment and a creation stamp.
 */
using System;
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_System_History : BaseDataObject
	{
        public string HZ_InstallationCode { get; set; }
        public string HZ_ActivityCode { get; set; }
        public string HZ_TrackingID { get; set; }
        public string HZ_SourceObject { get; set; }
        public string HZ_TargetObject { get; set; }
        /// <summary>
        /// SourceQty and TargetQty are separate decimal? values; nothing here keeps them equal or
        /// derives one from the other.
        /// </summary>
        public decimal? HZ_SourceQty { get; set; }
        public decimal? HZ_TargetQty { get; set; }
        public string HZ_InUnit { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Comment { get; set; }
        public string HZ_AuditID { get; set; }
        public DateTime? HZ_RowCreatedOn { get; set; }
        public string HZ_RowCreatedBy { get; set; }
	}
}
