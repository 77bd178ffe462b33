/*
 * Holds one installation's settings as a flat record: default site, zone and menu, captions,
 * feature switches, sync limits and ID formatting. Most switches are strings rather than booleans,
 * many with a _YN suffix, so callers must compare the text themselves. The nullable numeric and
 * date members use null for a value that is not set.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_InstParams : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Description { get; set; }
        public string HZ_eMail { get; set; }
        public string HZ_DefaultSite { get; set; }
        public string HZ_DefaultZone { get; set; }
        public string HZ_DefaultMenu { get; set; }
        public string HZ_CountryCode { get; set; }
        /// <summary>
        /// Three separate country flags sit alongside HZ_CountryCode, and this class does not keep
        /// them consistent with one another.
        /// </summary>
        public string HZ_USInstallation { get; set; }
        public string HZ_UKInstallation { get; set; }
        public string HZ_IEInstallation { get; set; }
        public string HZ_USStateCode { get; set; }
        public string HZ_UnitCaption { get; set; }
        public string HZ_ZoneCaption { get; set; }
        public string HZ_Enabled { get; set; }
        /// <summary>
        /// Null means no expiry date is stored.
        /// </summary>
        public DateTime? HZ_ExpiryDate { get; set; }
        public string HZ_DisplayHeading { get; set; }
        public string HZ_InstallType { get; set; }
        public string HZ_RequireShipmentInvoice { get; set; }
        public string HZ_RequireShipmentDisposalCert { get; set; }
        public string HZ_InstWebSite { get; set; }
        public string HZ_Footer { get; set; }
        public string HZ_AuditEnabled { get; set; }
        public string HZ_MoveSignoffZones { get; set; }
        public string HZ_MoveSignoffWaste { get; set; }
        public string HZ_AuditStepResolutionRequiredYN { get; set; }
        public string HZ_Recommendations_YN { get; set; }
        public string HZ_Observations_YN { get; set; }
        public string HZ_Clients_YN { get; set; }
        public string HZ_WIMS_YN { get; set; }
        public string HZ_Tasks_YN { get; set; }
        public string HZ_Printing_YN { get; set; }
        public string HZ_Incidents_YN { get; set; }
        public short? HZ_ImageQuality { get; set; }
        /// <summary>
        /// Raw image bytes; may be null.
        /// </summary>
        public byte[] HZ_Report_Logo { get; set; }
        public string HZ_ComahEnabled_YN { get; set; }
        public short? HZ_FirstDayOfWeek { get; set; }
        public string HZ_AllowSyncOnCellular_YN { get; set; }
        public string HZ_AutoSyncAfterTrans_YN { get; set; }
        /// <summary>
        /// A nullable count of minutes; null leaves the limit unset, which is not the same as zero.
        /// </summary>
        public int? HZ_MaxMinsWithoutSync { get; set; }
        public string HZ_IntersiteShipmentsEnabled_YN { get; set; }
        public string HZ_DefaultUnitTypePrefix { get; set; }
        public string HZ_LimitWasteProfilesToSite_YN { get; set; }
        public string HZ_IDPrefix { get; set; }
        /// <summary>
        /// A nullable short, so a length must fit the short range, and null stands for no length
        /// recorded.
        /// </summary>
        public short? HZ_UnitIDLength { get; set; }
    }
}
