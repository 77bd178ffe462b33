/*
 * Carries the outcome of reading one scanned value: the raw input, the value extracted from it,
 * and whether it is a valid QR code. It also holds the location, zone, unit and waste details
 * found, plus the zone inspection flags.
 */
namespace HazMat.DataObjects.HelperObjects
{
    public class QRCodeData
    {

       public string ErrorMessage { get; set; }

        public string LocationID {get; set; }

        public string LocationDescription { get; set; }
        
        public bool IsQRCode {get; set; }

        public string OriginalInputValue {get; set; }
        
        public string PrimaryValueExtracted { get; set; }

        public bool QRCodeIsValid {get; set; }

        /// <summary>
        /// Typed as object, so callers must cast it back to whatever type they stored.
        /// </summary>
        public object SelectedItem { get; set; }
        public string UnitID { get; set; }

       
        public string WasteCode { get; set; }

         public string ZoneDescription{get ; set;}

        public string ZoneID {get; set; }

        public bool ZoneInspectionIsMandatory {get; set; }

        public bool ZoneInspectUnitQty {get; set; }

        public bool ZoneInspectUnitQtyIsMandatory {get; set; }

        public bool ZoneIsToBeInspected {get; set; }
   
    }
}
