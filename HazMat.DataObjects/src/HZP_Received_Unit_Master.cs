/*
 * Summary of one receive run for an installation. It holds the run number both as an int and as a
 * string, the business card, the run date and optional totals of units received and rejected.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_Received_Unit_Master : BaseDataObject
    {
        public string HZ_ReceiveRunString { get; set; }
        public string HZ_InstallationCode { get; set; }
        public int HZ_ReceiveRun { get; set; }
        public string HZ_BusinessCard { get; set; }
        /// <summary>
        /// Not nullable, so it reads as DateTime.MinValue until it is set.
        /// </summary>
        public DateTime HZ_RunDate { get; set; }
        public short? HZ_TotalUnitsReceived { get; set; }
        public short? HZ_TotalUnitsRejected { get; set; }
    }
}
