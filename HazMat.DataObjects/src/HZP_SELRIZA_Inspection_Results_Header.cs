/*
 * Holds the header for one inspection run, identified by installation, year, week, site and zone,
 * with who started and finished it and when.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_SELRIZA_Inspection_Results_Header : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Year { get; set; }
        /// <summary>
        /// Non-nullable Int16, so an unset week reads as 0.
        /// </summary>
        public Int16 HZ_WeekOfYear { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Zone { get; set; }
        public DateTime? HZ_StartedDate { get; set; }
        public string HZ_StartedUser { get; set; }
        public DateTime? HZ_FinishedDate { get; set; }
        public string HZ_FinishedUser { get; set; }
    }
}
