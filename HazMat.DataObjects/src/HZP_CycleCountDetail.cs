/*
 * One unit within a cycle count, keyed by installation and count ID. The site, zone and location
 * where the unit was counted sit beside its previous ones, followed by who counted it and when, a
 * processed flag held as a string, and who committed it and when. Steps that have not happened yet
 * stay null.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_CycleCountDetail : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_CycleCountID { get; set; }
        public string HZ_Unit { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Zone { get; set; }
        public string HZ_Location { get; set; }
        public string HZ_PrevSite { get; set; }
        public string HZ_PrevZone { get; set; }
        public string HZ_PrevLocation { get; set; }
        public DateTime? HZ_DateCounted { get; set; }
        public string HZ_UserCounted { get; set; }
        public string HZ_Processed_YN { get; set; }
        public DateTime? HZ_DateCommitted { get; set; }
        public string HZ_UserCommitted { get; set; }
    }
}
