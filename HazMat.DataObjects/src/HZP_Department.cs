/*
 * Represents a department row within a site, with HZ_Dept as the value and HZ_Description as the
 * display text.
 */
namespace HazMat.DataObjects
{
    public class HZP_Department : BaseDataObject
    {
        /// <summary>
        /// The default -1 gives just the description; 0 gives "Desc - Value" and 1 gives "Value -
        /// Desc". Example: dept "LAB" described as "Laboratory" with format 1 yields "LAB -
        /// Laboratory".
        /// </summary>
        public string getDescription(int format = -1)
        {
            if (format == 0) // Desc - Value
            {
                return this.HZ_Description + " - " + this.HZ_Dept;
            }
            else if (format == 1) // Value - Desc
            {
                return this.HZ_Dept + " - " + this.HZ_Description;
            }
            else  // Just description
            {
                return this.HZ_Description;
            }
        }

        public string DescriptionValue { get { return this.HZ_Description + " - " + this.HZ_Dept; } }
        public string ValueDescription { get { return this.HZ_Dept + " - " + this.HZ_Description; } }
        public string Description { get { return this.HZ_Description; } }

        public override string getValue()
        {
            return this.HZ_Dept;
        }

        public string HZ_InstallationCode { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Dept { get; set; }
        public string HZ_Description { get; set; }
        /// <summary>
        /// Nullable, so null means no target is recorded.
        /// </summary>
        public short? HZ_RecoveryTarget { get; set; }
    }
}
