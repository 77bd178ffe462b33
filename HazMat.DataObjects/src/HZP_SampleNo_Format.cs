namespace HazMat.DataObjects
{
    /// <summary>
    /// Sample-number prefix and reset settings, keyed by site, department and zone; the period
    /// flags are strings.
    /// </summary>
    public class HZP_SampleNo_Format : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Dept { get; set; }
        public string HZ_Zone { get; set; }
        public string HZ_Prefix { get; set; }
        public string HZ_Daily { get; set; }
        public string HZ_Weekly { get; set; }
        public string HZ_Monthly { get; set; }
    }
}
