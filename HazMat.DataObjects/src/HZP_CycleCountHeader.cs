/*
 * Header for one cycle count, keyed by installation and count ID, covering a site, zone and
 * location. It records who started the count and when, the latest activity and user, and the
 * commit date and user, each nullable until that step occurs.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_CycleCountHeader : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_CycleCountID { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Zone { get; set; }
        public string HZ_Location { get; set; }
        public DateTime? HZ_StartDate { get; set; }
        public string HZ_StartUserID { get; set; }
        public DateTime? HZ_LastActivityDate { get; set; }
        public string HZ_LastUserID { get; set; }
        public DateTime? HZ_CommitDate { get; set; }
        public string HZ_CommitUserID { get; set; }
    }
}
