namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class AssignDisposalRouteByBatchObject : BaseDataObject
    {
        /// <summary>
        /// Pairs the batch with the disposal route header to assign to it.
        /// </summary>
        public HZP_Batch_Info batchInfoObject { get; set; }
        public HZP_Disposal_Route_Header disposalRouteHeaderObject { get; set; }
    }
}
