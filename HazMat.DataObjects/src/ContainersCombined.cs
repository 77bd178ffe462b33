namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class ContainersCombined : BaseDataObject
    {
        /// <summary>
        /// Pairs a source container with the target it is combined into.
        /// </summary>
        public string HZ_InstallationCode { get; set; }
        public string SourceContainer { get; set; }
        public string TargetContainer { get; set; }
    }
}
