/*
 * Reason code with description for an installation, offering several display forms of the same two
 * fields. getValue is overridden to return the code, so generic value lookups on the base type
 * yield it.
 */
using MvvmHelpers;
using System.ComponentModel;

namespace HazMat.DataObjects
{
    public class HZP_Received_Unit_Reasons : BaseDataObject
    {

        /// <summary>
        /// The format argument has no effect, because every value reaches the default branch and
        /// returns HZ_Description.
        /// </summary>
        public string getDescription(int format = -1)
        {
            switch (format)
            {
                default:
                    {
                        return this.HZ_Description;
                    }
            }
        }

        /// <summary>
        /// With description "Damaged" and code "D1" this returns "Damaged - D1". A null part joins
        /// as empty text, which leaves " - D1".
        /// </summary>
        public string DescriptionValue
        {
            get { return this.HZ_Description + " - " + this.HZ_ReasonCode; }
        }

        public string ValueDescription
        {
            get { return this.HZ_ReasonCode + " - " + this.HZ_Description; }
        }

        public string Description
        {
            get { return this.HZ_Description; }
        }

        public override string getValue()
        {
            return this.HZ_ReasonCode;
        }

        public string HZ_InstallationCode { get; set; }
        public string HZ_ReasonCode { get; set; }
        public string HZ_Description { get; set; }
    }
}
