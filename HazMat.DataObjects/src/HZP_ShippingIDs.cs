/*
 * Represents one shipment, keyed by HZ_ShippingID and described by HZ_ShippingDescription. It
 * records each stage (creation, printing, shipping, disposal, costing, receipt) with paired
 * timestamp, user and full user name fields, plus carriers, documents, costs and site routing.
 * getValue and getDescription give the key and display text, and the combined text is also exposed
 * as properties for binding. Every date, cost and numeric member is nullable, so null marks a
 * stage or amount not yet recorded. Yes/no style settings are plain strings.
 */
using System;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
    public class HZP_ShippingIDs : BaseDataObject
    {
        public override string getValue()
        {
            return this.HZ_ShippingID;
        }

        /// <summary>
        /// The default -1 gives only the description; 0 gives "Desc - Value" and 1 gives "Value -
        /// Desc". Any other number falls back to the description. Example: ID "S100" described as
        /// "Drums" with format 0 gives "Drums - S100".
        /// </summary>
        public string getDescription(int format = -1)
        {
            if (format == 0) // Desc - Value
            {
                return this.HZ_ShippingDescription + " - " + this.HZ_ShippingID;
            }
            else if (format == 1)  // Value - Desc
            {
                return this.HZ_ShippingID + " - " + this.HZ_ShippingDescription;
            }
            else  // Just description
            {
                return this.HZ_ShippingDescription;
            }
        }

        public string DescriptionValue { get { return this.HZ_ShippingDescription + " - " + this.HZ_ShippingID; } } 
        public string ValueDescription { get { return this.HZ_ShippingID + " - " + this.HZ_ShippingDescription; } } 
        public string Description { get { return this.HZ_ShippingDescription; } } 

        public string HZ_InstallationCode { get; set; }
        public string HZ_ShippingID { get; set; }
        public string HZ_ShipmentType { get; set; }
        public string HZ_ShippingDescription { get; set; }
        /// <summary>
        /// Each stage keeps a timestamp here, a user in the matching HZ_User field and a fuller
        /// name in the HZ_FullUser field. Nothing in this class ties the three together, so callers
        /// set them as a group.
        /// </summary>
        public DateTime? HZ_DateTimeCreated { get; set; }
        public DateTime? HZ_DateTimePrinted { get; set; }
        public DateTime? HZ_DateTimeShipped { get; set; }
        public DateTime? HZ_DateTimeDisposed { get; set; }
        public DateTime? HZ_DateTimeDisposalCert { get; set; }
        public DateTime? HZ_DateTimeCosted { get; set; }
        public DateTime? HZ_DateTimeReceived { get; set; }
        public string HZ_UserCreated { get; set; }
        public string HZ_UserPrinted { get; set; }
        public string HZ_UserShipped { get; set; }
        public string HZ_UserDisposed { get; set; }
        public string HZ_UserCosted { get; set; }
        public string HZ_UserReceived { get; set; }
        public string HZ_FullUserCreated { get; set; }
        public string HZ_FullUserPrinted { get; set; }
        public string HZ_FullUserShipped { get; set; }
        public string HZ_FullUserDisposed { get; set; }
        public string HZ_FullUserCosted { get; set; }
        public string HZ_FullUserReceived { get; set; }
        public string HZ_DisposalCertNo { get; set; }
        /// <summary>
        /// Expected and invoiced cost are separate nullable decimals; null means no amount was
        /// entered, not zero.
        /// </summary>
        public decimal? HZ_ExpectedCost { get; set; }
        public decimal? HZ_InvoicedCost { get; set; }
        public string HZ_DocumentationInvalid { get; set; }
        public string HZ_Trailer { get; set; }
        public string HZ_Notifier { get; set; }
        public string HZ_Disposer { get; set; }
        public string HZ_TransferStation { get; set; }
        /// <summary>
        /// Up to three carriers, each paired by number with a registration in HZ_CarrierReg1 to
        /// HZ_CarrierReg3.
        /// </summary>
        public string HZ_Carrier1 { get; set; }
        public string HZ_Carrier2 { get; set; }
        public string HZ_Carrier3 { get; set; }
        public string HZ_CarrierReg1 { get; set; }
        public string HZ_CarrierReg2 { get; set; }
        public string HZ_CarrierReg3 { get; set; }
        public string HZ_CountryCode { get; set; }
        public string HZ_Annex { get; set; }
        public string HZ_Technology { get; set; }
        public string HZ_SealNumber { get; set; }
        public string HZ_DocList { get; set; }
        /// <summary>
        /// Nullable; null leaves the sequence unset.
        /// </summary>
        public int? HZ_Seq { get; set; }
        public string HZ_ShippingTemplate { get; set; }
        public string HZ_Hazardous { get; set; }
        public string HZ_WasteType { get; set; }
        public string HZ_SiteShipped { get; set; }
        public string HZ_SiteReceived { get; set; }
        /// <summary>
        /// A nullable decimal count of days; null means no warning period is stored.
        /// </summary>
        public decimal? HZ_CertWarningDays { get; set; }
        public string HZ_ForceDRCode { get; set; }
        public string HZ_ManifestNo { get; set; }
        public string HZ_ShippingLabelFormat { get; set; }
        public string HZ_ProducingSite { get; set; }
        public string HZ_PreNotificationDone { get; set; }
        public string HZ_BulkShipment { get; set; }
        public string HZ_ManifestUnitType { get; set; }
        public string HZ_BulkUnit { get; set; }
        public string HZ_AllowEmptyUnits { get; set; }
        public string HZ_ShippedZone { get; set; }
        public string HZ_PreNotification1To { get; set; }
        public string HZ_PreNotification2To { get; set; }
        public string HZ_PreNotification3To { get; set; }
        public string HZ_Project { get; set; }
    }
}
