/*
 * Represents a project row with HZ_Project as the value and HZ_Description as the display text.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_Projects : BaseDataObject
    {
        /// <summary>
        /// Ignores format and always returns the description.
        /// </summary>
        public string getDescription(int format = -1)
        {
            return this.HZ_Description;
        }

        public string DescriptionValue { get { return this.HZ_Description + " - " + this.HZ_Project; } }
        public string ValueDescription { get { return this.HZ_Project + " - " + this.HZ_Description; } }
        public string Description { get { return this.HZ_Description; } }

        public override string getValue()
        {
            return this.HZ_Project;
        }


        public string HZ_InstallationCode { get; set; }
        public string HZ_Project { get; set; }
        public string HZ_Description { get; set; }
        public string HZ_RowCreatedBy { get; set; }
        /// <summary>
        /// A non-nullable DateTime, so an unset creation time reads as DateTime.MinValue rather
        /// than null.
        /// </summary>
        public DateTime HZ_RowCreatedOn { get; set; }
    }
}
