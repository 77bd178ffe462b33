namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class CreateBatchObject : BaseDataObject
    {
        /// <summary>
        /// Values the backend uses to create batches and print their labels.
        /// </summary>
        public string batchRootValue { get; set; }
        public string batchDescription { get; set; }
        public HZP_Printers printerObject { get; set; }
        public int numberOfLabelsToPrintPerBatch { get; set; }
        /// <summary>
        /// Defaults to one batch when the caller does not set a count.
        /// </summary>
        public int NoOfBatchesToCreate { get; set; } = 1;
    }
}
