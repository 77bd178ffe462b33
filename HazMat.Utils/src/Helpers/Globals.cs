/*
 * Holds app-wide static state shared across the program, such as the current user, site,
 * application object, camera flag, customer logo and sync options, together with a few helpers.
 * Most of the state is plain settable statics that other code fills in and reads, while InitURL
 * reads and writes through Settings and DeviceID is read from the device plugin. The helpers are a
 * parser that turns a scanned URL-style QR code into a QRCodeData result, a converter from a
 * scale's ounce reading to whole grams, and a picker that returns one of three values by the
 * running platform.
 */
using Plugin.Geolocator.Abstractions;
using System;

using Xamarin.Forms;
using HazMat.DataObjects.HelperObjects;
using HazMat.DataObjects;
using Plugin.DeviceInfo;

namespace HazMat.Utils.Helpers
{
    public static class Globals
    {
        /// <summary>
        /// The init service's address, kept in Settings so that a run can point it at another server.
        /// </summary>
        public static string InitURL
        {
            get { return Settings.InitURL; }
            set { Settings.InitURL = value; }
        }
        public const string version = "2.1.920";
        public const int NumTables = 66;

        public static IGeolocator location;

        public static HZT_Users user { get ; set ; }

        public static HZP_Site site { get;set;}
        public static Application App { get; set; }

        /// <summary>
        /// Starts as true, so HasCamera reports a camera until something sets it to false.
        /// </summary>
        private static bool _hasCamera = true;
        public static bool HasCamera
        {
            get { return _hasCamera; }
            set { _hasCamera = value; }
        }

        public static byte[] CustomerLogo { get; set; }
        public static int? MaxMinsWithoutSync { get; set; }
        public static string AutoSyncAfterTrans_YN { get; set; }
        public static string AllowSyncOnCellular_YN { get; set; }
        public static string IntersiteShipmentsEnabled_YN { get; set; }
        public static string IDPrefix { get; set; } //  a way to uniquely identify a device inside an organization  (since local user ids are no longer globally unique)
        public static string DeviceID
        {
            // Read from the device plugin on every access rather than stored here.
            get { return CrossDeviceInfo.Current.Id; }
        }

        
        /// <summary>
        /// Parses the unit, waste and zone keys in that order, and each stage runs only while no
        /// error has been recorded, so the first failure's message is the one returned.
        /// qrCodeMustContain decides which key is required and which value goes into
        /// PrimaryValueExtracted. Keys that are not required are optional and their fields stay
        /// unset when absent. A QRCodeData object is always returned, and QRCodeIsValid is set only
        /// when every stage passed.
        /// </summary>
        public static QRCodeData extractBarCodeData(string inputValue, eQRCodeMustContain qrCodeMustContain, bool whenVerifyingZoneCheckIfIsZoneBarcode, string siteID)
        {
            QRCodeData d = new QRCodeData();
            int startIdx = -1;
            int endIdx = -1;
            string Key = "";
            bool ReturnWithError = false;

            // Null input becomes empty, so it falls out below as a non-QR result instead of
            // throwing.
            if (inputValue == null) { inputValue = ""; }
            // Newlines are stripped before the original is saved, so OriginalInputValue keeps its
            // case but has no newlines, while all matching below works on the upper-cased copy and
            // so finds keys in any case.
            inputValue = inputValue.Replace(Environment.NewLine, "");
            d.OriginalInputValue = inputValue;
            inputValue = inputValue.ToUpper();

            if (string.IsNullOrEmpty(siteID)) { siteID = "TODO"; }

            //---------------------------------
            if (!inputValue.Contains("HTTP") && !inputValue.Contains("HTTPS"))
            {
                // Input without "HTTP" anywhere counts as a plain barcode: IsQRCode and
                // QRCodeIsValid stay false and there is no error message.
                return d;
            }

            d.IsQRCode = true;


            //---------------------------------
            Key = "TRACKINGID=";

            // The long key is tried before the short one.
            startIdx = inputValue.ToUpper().IndexOf(Key);
            if (startIdx == -1)
            {
                Key = "T=";
                startIdx = inputValue.ToUpper().IndexOf(Key);

                if (startIdx == -1)
                {
                    // A missing unit key is an error only when a storage unit is required;
                    // otherwise parsing goes on to the waste key.
                    if (qrCodeMustContain == eQRCodeMustContain.StorageUnit)
                    {
                        ReturnWithError = true;
                        d.ErrorMessage = "This is not a valid [Storage Unit] QR Code. It does not contain the key [TrackingID=] or [T=].";
                    }

                }
            }

            if (!ReturnWithError)
            {
                if (startIdx != -1)
                {
                    startIdx = startIdx + Key.Length;
                    //  ie.  ".../_TRACKINGID=0002180"
                    endIdx = inputValue.IndexOf("&", startIdx);
                    if (endIdx == -1)
                    {
                        d.UnitID = inputValue.Substring(startIdx).Trim().ToUpper();
                    }
                    else
                    {
                        d.UnitID = inputValue.Substring(startIdx, endIdx - startIdx).Trim().ToUpper();
                    }
                    if (qrCodeMustContain == eQRCodeMustContain.StorageUnit)
                    {
                        d.PrimaryValueExtracted = d.UnitID;
                    }
                    // A key present with an empty value, as in "T=&W=AB", fails only when a
                    // storage unit is required.
                    if (string.IsNullOrEmpty(d.UnitID))
                    {
                        if (qrCodeMustContain == eQRCodeMustContain.StorageUnit)
                        {
                            ReturnWithError = true;
                            d.ErrorMessage = "The Storage Unit ID contained in the QR Code is blank.";
                        }
                    }
                }


            }

            //---------------------------------
            if (!ReturnWithError)
            {
                // Same search and cut as for the unit key, using "WASTE=" then "W=", and it fails
                // only when a waste code is required.
                Key = "WASTE=";
                startIdx = inputValue.ToUpper().IndexOf(Key);
                if (startIdx == -1)
                {
                    Key = "W=";
                    startIdx = inputValue.ToUpper().IndexOf(Key);

                    if (startIdx == -1)
                    {
                        if (qrCodeMustContain == eQRCodeMustContain.WasteCode)
                        {
                            ReturnWithError = true;
                            d.ErrorMessage = "This is not a valid [Waste Code] QR Code. It does not contain the key [Waste=] or [W=].";
                        }
                    }
                }

                if (!ReturnWithError)
                {
                    if (startIdx != -1)
                    {
                        startIdx = startIdx + Key.Length;
                        endIdx = inputValue.IndexOf("&", startIdx);
                        if (endIdx == -1)
                        {
                            d.WasteCode = inputValue.Substring(startIdx).Trim().ToUpper();
                        }
                        else
                        {
                            d.WasteCode = inputValue.Substring(startIdx, endIdx - startIdx).Trim().ToUpper();
                        }
                        if (qrCodeMustContain == eQRCodeMustContain.WasteCode)
                        {
                            d.PrimaryValueExtracted = d.WasteCode;
                        }
                        if (string.IsNullOrEmpty(d.WasteCode))
                        {
                            if (qrCodeMustContain == eQRCodeMustContain.WasteCode)
                            {
                                ReturnWithError = true;
                                d.ErrorMessage = "The Waste Code contained in the QR Code is blank.";
                            }
                        }
                    }
                }
            }

            //---------------------------------
            string ZoneBarscodeIDExtracted = "";
            if (!ReturnWithError)
            {
                // Same pattern for the zone key, except that ZoneID is set only when the extracted
                // value is non-empty.
                Key = "ZONE=";
                startIdx = inputValue.ToUpper().IndexOf(Key);
                if (startIdx == -1)
                {
                    Key = "Z=";
                    startIdx = inputValue.ToUpper().IndexOf(Key);

                    if (startIdx == -1)
                    {
                        if (qrCodeMustContain == eQRCodeMustContain.ZoneID_BarcodeID)
                        {
                            ReturnWithError = true;
                            d.ErrorMessage = "This is not a valid [Zone] QR Code. It does not contain the key [Zone=] or [Z=].";
                        }
                    }
                }

                if (!ReturnWithError)
                {
                    if (startIdx != -1)
                    {
                        startIdx = startIdx + Key.Length;
                        endIdx = inputValue.IndexOf("&", startIdx);
                        if (endIdx == -1)
                        {
                            ZoneBarscodeIDExtracted = inputValue.Substring(startIdx).Trim().ToUpper();
                        }
                        else
                        {
                            ZoneBarscodeIDExtracted = inputValue.Substring(startIdx, endIdx - startIdx).Trim().ToUpper();
                        }

                        if (qrCodeMustContain == eQRCodeMustContain.ZoneID_BarcodeID)
                        {
                            d.PrimaryValueExtracted = ZoneBarscodeIDExtracted;
                        }

                        if (string.IsNullOrEmpty(ZoneBarscodeIDExtracted))
                        {
                            if (qrCodeMustContain == eQRCodeMustContain.ZoneID_BarcodeID)
                            {
                                ReturnWithError = true;
                                d.ErrorMessage = "The Zone ID / Zone Barcode ID contained in the QR Code is blank.";
                            }
                        }
                        else
                        {
                            d.ZoneID = ZoneBarscodeIDExtracted;
                        }
                    }
                }
            }

                if (!ReturnWithError)
                {
                    // Even when no key is required, at least one of the three values must be
                    // non-empty. The message shows the upper-cased input after a blank line.
                    if (string.IsNullOrEmpty(d.UnitID) && string.IsNullOrEmpty(d.WasteCode) && string.IsNullOrEmpty(ZoneBarscodeIDExtracted))
                    {
                        ReturnWithError = true;
                        d.ErrorMessage = string.Format("This is not a valid HazMat QR Code. It does not contain a HazMat Unit ID, HazMat Waste Code or HazMat Zone ID / Zone Barcode ID.{0}{0}{1}", Environment.NewLine, inputValue);
                    }
                }

            if (!ReturnWithError)
            {
                d.QRCodeIsValid = true;
            }
            return d;
        }

        /// <summary>
        /// Keeps only the digits and dots of the reading and left-pads it to five characters. The
        /// first two characters count as units of 16 ounces, the next two as whole ounces and the
        /// fifth as tenths. The total is multiplied by 28.3495 and cut at the decimal point.
        /// Example: "01025" gives 16 + 2 + 0.5 = 18.5 oz, which is 524.46575 g and is returned as
        /// "524". Only the first five characters are used, so longer readings lose their tail.
        /// </summary>
        public static string ElanePlus5_OzToGrams(string sReceivedData)

        {

            string sTemp = string.Empty;

            decimal vOunces;

            decimal vDecimal;

            // Any exception, including one from null input or a failed number parse, is swallowed,
            // and the string built up to that point is returned instead of grams.
            try

            {

                for (int iCount = 0; iCount <= (sReceivedData.Length - 1); iCount++)

                {

                    if ((sReceivedData.Substring(iCount, 1).ToCharArray()[0] >= Convert.ToChar("0") && sReceivedData.Substring(iCount, 1).ToCharArray()[0] <= Convert.ToChar("9")
                                         || sReceivedData.Substring(iCount, 1).ToCharArray()[0] == Convert.ToChar(".")))
                    {

                        sTemp += sReceivedData.Substring(iCount, 1);

                    }

                }

                sTemp = sTemp.PadLeft(5, Convert.ToChar("0"));

                vOunces = Convert.ToDecimal(sTemp.Substring(0, 2));

                decimal vOuncesPart2 = Convert.ToDecimal(sTemp.Substring(2, 2));

                vDecimal = Decimal.Divide(Convert.ToDecimal(sTemp.Substring(4, 1)), Convert.ToDecimal(10));

                sTemp = Convert.ToString(Decimal.Multiply((vOuncesPart2 + vDecimal + (Decimal.Multiply(vOunces, Convert.ToDecimal(16)))), Convert.ToDecimal(28.3495)));

                // The fraction is cut off rather than rounded, so 524.9 becomes "524".
                if (sTemp.IndexOf(Convert.ToChar(".")) > 0)
                {

                    sTemp = sTemp.Substring(0, sTemp.IndexOf(Convert.ToChar(".")));

                }

            }

            catch (Exception)

            {

            }

            return sTemp;

        }


        public static string PercentageUom { get; set; } = "%AGE";

        /// <summary>
        /// Picks the argument that matches Device.RuntimePlatform. Any other platform gets
        /// default(T), which is null for reference types.
        /// </summary>
        public static T OnPlatform<T>(T android, T ios, T uwp)
        {
            switch (Xamarin.Forms.Device.RuntimePlatform)
            {
                case Xamarin.Forms.Device.Android:
                    return android;
                case Xamarin.Forms.Device.iOS:
                    return ios;
                case Xamarin.Forms.Device.UWP:
                    return uwp;
                default:
                    return default(T);
            }
        }

        public static int MaxRows = 999;
        public static bool canTriggerParent = true;
        public static bool canTriggerChildren = true;
        public static bool updateCount = true;

        public enum eUnitWasteQuantifiedStatus
        {
            ContainsBothQuantifiedAndUnquantified = 0,
            ContainsNoTrackedItem = 1,
            Quantified = 2,
            UnQuantified = 3,
        };

    }
}
