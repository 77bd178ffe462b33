/*
 * Queued label print job: the job number, label type and raw label data, status and message, site,
 * printer, format name, an optional label count and the submission time.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_PrintQueue : BaseDataObject
    {
        public string HZ_JobNum { get; set; }
        public string HZ_LabelType { get; set; }
        public string HZ_LabelData { get; set; }
        public string HZ_Status { get; set; }
        public string HZ_Message { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Printer { get; set; }
        public string HZ_FormatName { get; set; }
        /// <summary>
        /// A short, so label counts above 32767 cannot be stored here.
        /// </summary>
        public short? HZ_LabelQty { get; set; }
        public DateTime? HZ_DateTimeSubmitted { get; set; }
    }
}
