/*
 * Represents one batch row and builds its display text in either order from HZ_Description and
 * HZ_BatchNo, joined by " - ".
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_Batch_Info : BaseDataObject
    {
        public override string getValue()
        {
            return this.HZ_BatchNo;
        }

        /// <summary>
        /// Format 0, the default here, gives "Desc - Value"; any other number gives "Value - Desc".
        /// Example: description "Solvents" with batch "B12" gives "Solvents - B12" for format 0 and
        /// "B12 - Solvents" for 1 or -1.
        /// </summary>
        public string getDescription(int format = 0)
        {
            if (format == 0) // Desc - Value
            {
                return this.HZ_Description + " - " + this.HZ_BatchNo;
            }
            else  // Value - Desc
            {
                return this.HZ_BatchNo + " - " + this.HZ_Description;
            }
        }

        public string DescriptionValue { get { return this.HZ_Description + " - " + this.HZ_BatchNo; } }
        public string ValueDescription { get { return this.HZ_BatchNo + " - " + this.HZ_Description; } }
        public string Description { get { return this.HZ_Description; } }

        public string HZ_InstallationCode { get; set; }
        public string HZ_BatchNo { get; set; }
        public string HZ_Description { get; set; }
        public string HZ_DisposalRouteID { get; set; }
        public string HZ_Site { get; set; }
        public DateTime? HZ_DateTimeCompleted { get; set; }
    }
}
