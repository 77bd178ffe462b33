/*
 * Holds one inspection result row: year, week, unit, site, zone, waste and compliance data, plus
 * twenty numbered result strings. All are plain settable properties with no validation, and
 * nothing in the class ties a numbered result to a particular check.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_SELRIZA_Inspection_Results : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Year { get; set; }
        /// <summary>
        /// Nullable here, unlike the week on the header type, so a result row can carry no week at
        /// all.
        /// </summary>
        public Int16? HZ_WeekOfYear { get; set; }
        public string HZ_Unit { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Zone { get; set; }
        /// <summary>
        /// The conformance flag is a free string, and nothing here derives it from the result
        /// slots.
        /// </summary>
        public string HZ_Conforming_YN { get; set; }
        public DateTime? HZ_DateOfInspection { get; set; }
        public string HZ_IsHazWaste_YN { get; set; }
        public string HZ_Waste { get; set; }
        public string HZ_UnitType { get; set; }
        public DateTime? HZ_DateTimeCompliance { get; set; }
        public string HZ_Comment { get; set; }
        public string HZ_InspectedBy { get; set; }
        /// <summary>
        /// The twenty result slots are independent strings; the class sets no rule on how many are
        /// filled or what values they take.
        /// </summary>
        public string HZ_Result1 { get; set; }
        public string HZ_Result2 { get; set; }
        public string HZ_Result3 { get; set; }
        public string HZ_Result4 { get; set; }
        public string HZ_Result5 { get; set; }
        public string HZ_Result6 { get; set; }
        public string HZ_Result7 { get; set; }
        public string HZ_Result8 { get; set; }
        public string HZ_Result9 { get; set; }
        public string HZ_Result10 { get; set; }
        public string HZ_Result11 { get; set; }
        public string HZ_Result12 { get; set; }
        public string HZ_Result13 { get; set; }
        public string HZ_Result14 { get; set; }
        public string HZ_Result15 { get; set; }
        public string HZ_Result16 { get; set; }
        public string HZ_Result17 { get; set; }
        public string HZ_Result18 { get; set; }
        public string HZ_Result19 { get; set; }
        public string HZ_Result20 { get; set; }
    }
}
