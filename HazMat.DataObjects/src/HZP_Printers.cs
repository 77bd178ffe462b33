/*
 * Represents a printer row, with HZ_Printer as the value and HZ_Description as the display text.
 * It also carries site, zone, connection and language settings, all stored as strings.
 */
namespace HazMat.DataObjects
{
    public class HZP_Printers : BaseDataObject
    {
        /// <summary>
        /// The format argument is ignored: every call returns HZ_Description, unlike the combined
        /// forms in DescriptionValue and ValueDescription.
        /// </summary>
        public string getDescription(int format = -1)
        {
            return this.HZ_Description;
        }

        public string DescriptionValue { get { return this.HZ_Description + " - " + this.HZ_Printer; } }
        public string ValueDescription { get { return this.HZ_Printer + " - " + this.HZ_Description; } }
        public string Description { get { return this.HZ_Description; } }

        public override string getValue()
        {
            return this.HZ_Printer;
        }

        public string HZ_InstallationCode { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Printer { get; set; }
        public string HZ_Description { get; set; }
        public string HZ_IPAddress { get; set; }
        public string HZ_MacAddress { get; set; }
        public string HZ_ComPort { get; set; }
        public string HZ_Zone { get; set; }
        public string HZ_Manufacturer { get; set; }
        public string HZ_Model { get; set; }
        /// <summary>
        /// Flags such as HZ_Enabled, HZ_ZoneDefault and HZ_IsCompliance are strings, so callers
        /// compare text rather than test a boolean.
        /// </summary>
        public string HZ_Enabled { get; set; }
        public string HZ_ZoneDefault { get; set; }
        public string HZ_WindowsPrinterName { get; set; }
        public string HZ_IsCompliance { get; set; }
        public string HZ_PrinterLanguage { get; set; }
        public string HZ_Comms { get; set; }

    }
}
