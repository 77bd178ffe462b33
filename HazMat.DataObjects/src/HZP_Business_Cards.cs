/*
 * Represents one business card row, with HZ_BusinessCard as its value and HZ_BusinessDescription
 * as its display text. The fixed combined forms are also exposed as properties for binding.
 */
namespace HazMat.DataObjects
{
    public class HZP_Business_Cards : BaseDataObject
    {
        /// <summary>
        /// The default -1 returns only the description; 0 gives "Desc - Value" and 1 gives "Value -
        /// Desc". Any other number also falls back to the description alone. A null part joins as
        /// an empty string, so a null card code leaves a trailing " - ".
        /// </summary>
        public string getDescription(int format = -1)
        {
            if (format == 0) // Desc - Value
            {
                return this.HZ_BusinessDescription + " - " + this.HZ_BusinessCard;
            }
            else if (format == 1) // Value - Desc
            {
                return this.HZ_BusinessCard + " - " + this.HZ_BusinessDescription;
            }
            else  // Just description
            {
                return this.HZ_BusinessDescription;
            }
        }

        public string DescriptionValue { get { return this.HZ_BusinessDescription + " - " + this.HZ_BusinessCard; } }
        public string ValueDescription { get { return this.HZ_BusinessCard + " - " + this.HZ_BusinessDescription; } }
        public string Description { get { return this.HZ_BusinessDescription; } }

        public override string getValue()
        {
            return this.HZ_BusinessCard;
        }

        public string HZ_InstallationCode { get; set; }
        public string HZ_BusinessCard { get; set; }
        public string HZ_BusinessDescription { get; set; }
        public string HZ_Name { get; set; }
        public string HZ_RegistrationNumber { get; set; }
    }
}
