/*
 * Tests helpers that need no server: QR code parsing by Globals.extractBarCodeData, an encrypt and
 * decrypt round trip, and a setting written through Globals and read back by a new FileSettings on
 * the same file.
 */
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using Xunit;

namespace HazMat.Tests
{
    public class UtilsTests
    {
        [Fact]
        public void QRCodeWithUnitWasteAndZoneGivesAllThree()
        {
            // The query gives TrackingID, Waste and Z; the waste code and zone are expected in
            // upper case, the ID unchanged.
            var d = Globals.extractBarCodeData("https://hazmat.example/u?TrackingID=0002180&Waste=w01&Z=zone1", eQRCodeMustContain.StorageUnit, false, "S1");

            Assert.True(d.IsQRCode);
            Assert.True(d.QRCodeIsValid);
            Assert.Equal("0002180", d.UnitID);
            Assert.Equal("0002180", d.PrimaryValueExtracted);
            Assert.Equal("W01", d.WasteCode);
            Assert.Equal("ZONE1", d.ZoneID);
        }

        [Fact]
        public void QRCodeWithoutTheKeyItMustContainIsRefused()
        {
            // Zone is required but only W is given, so the code is invalid and the error names
            // both accepted keys.
            var d = Globals.extractBarCodeData("https://hazmat.example/u?W=W01", eQRCodeMustContain.ZoneID_BarcodeID, false, "S1");

            Assert.False(d.QRCodeIsValid);
            Assert.Contains("[Zone=] or [Z=]", d.ErrorMessage);
        }

        [Fact]
        public void EncryptThenDecryptWithTheSameIVGivesTheText()
        {
            // iv starts null and the same variable goes by ref to both calls, so Decrypt gets
            // whatever Encrypt left in it.
            byte[] iv = null;
            string secret = Crypto.Encrypt("pa55word", ref iv);

            Assert.NotEqual("pa55word", secret);
            Assert.Equal("pa55word", Crypto.Decrypt(secret, ref iv));
        }

        [Fact]
        public void SettingIsReadBackAfterANewStart()
        {
            // TestSetup's module initializer points HAZMAT_SETTINGS at SettingsFile, which the
            // fresh reader below opens.
            Globals.InitURL = "http://127.0.0.1:5099";

            // A new start reads the same file afresh.
            var afterRestart = new Plugin.Settings.FileSettings(TestSetup.SettingsFile);
            Assert.Equal("http://127.0.0.1:5099", afterRestart.GetValueOrDefault("init_url", ""));
        }
    }
}
