/*
 * Holds extra details for one tracking ID: manufacturer and manufacture date, serial and model
 * numbers, device and licence references, a manufacturer quantity, a description and a nuclide
 * code.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_TrackingID_Extension : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Trackingid { get; set; }
        public string HZ_Type { get; set; }
        public string HZ_Manufacturer { get; set; }
        /// <summary>
        /// Nullable, so an unknown manufacture date stays null.
        /// </summary>
        public DateTime? HZ_DateManufactured { get; set; }
        public string HZ_SerialNo { get; set; }
        public string HZ_ModelNo { get; set; }
        public string HZ_DeviceRef { get; set; }
        public string HZ_LicenceNo { get; set; }
        public decimal? HZ_ManufacturerQty { get; set; }
        public string HZ_Description { get; set; }
        public string HZ_Nuclide { get; set; }
    }
}
