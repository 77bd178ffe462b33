/*
 * Stores one named label format for a printer language, keeping the design both as bytes and as
 * text, with a nullable revision number.
 */
namespace HazMat.DataObjects
{
    public class HZP_LabelFormatDesign : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_FormatName { get; set; }
        public string HZ_PrinterLanguage { get; set; }
        public decimal? HZ_Revision { get; set; }
        public byte[] HZ_FormatDesign { get; set; }
        public string HZ_FormatDesignText { get; set; }
        public string HZ_HandlesIncrement { get; set; }
    }
}
