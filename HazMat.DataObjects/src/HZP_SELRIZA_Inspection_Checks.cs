/*
 * Holds one inspection question record as settable properties on a BaseDataObject subclass; no
 * logic runs here.
 */
namespace HazMat.DataObjects
{
    public class HZP_SELRIZA_Inspection_Checks : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        /// <summary>
        /// Non-nullable int, so an unset sequence reads as 0.
        /// </summary>
        public int HZ_QuestionSeq { get; set; }
        public string HZ_Question { get; set; }
        public string HZ_IsHaz_YN { get; set; }
        public string HZ_IsNonHaz_YN { get; set; }
        public string HZ_CheckedIsPass_YN { get; set; }
        public string HZ_Enabled_YN { get; set; }
        public string Result { get; set; }
    }
}
