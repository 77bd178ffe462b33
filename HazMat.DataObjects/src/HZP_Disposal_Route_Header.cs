namespace HazMat.DataObjects
{
    /// <summary>
    /// Class containing the data for HZP_Disposal_Route_Header
    /// </summary>
    public class HZP_Disposal_Route_Header : BaseDataObject
    {
        /// <summary>
        /// Returns the value of the Listmenu object - In this case the Route ID
        /// </summary>
        /// <returns></returns>
        public override string getValue()
        {
            // The route ID is the value a list selection returns.
            return (this.HZ_RouteID);
        }

        /// <summary>
        /// Returns value with description
        /// </summary>
        public string LongDescription
        {
            get
            {
                // A null ID or description just gives an empty part: "R1 - " when the description
                // is null.
                return this.HZ_RouteID + " - " + this.HZ_RouteDescription;
            }
        }

        /// <summary>
        /// Allows the caller to specify how they want the description to be formatted.
        /// </summary>
        /// <param name="format">0 First description then Value, 1 First Value then description, otherwise description only</param>
        /// <returns></returns>
        public string getDescription(int format = -1)
        {
            // Only 0 and 1 are special. The default -1, or any other value, returns the
            // description alone. Example: ID "R1", description "Landfill" gives "Landfill - R1"
            // for 0 and "R1 - Landfill" for 1.
            if (format == 0)
            {
                return this.HZ_RouteDescription + " - " + this.HZ_RouteID;
            }
            else if (format == 1)
            {
                return this.HZ_RouteID + " - " + this.HZ_RouteDescription;
            }
            else
            {
                return this.HZ_RouteDescription;
            }
        }

        /// <summary>
        /// Is Description -> Value
        /// </summary>
        public string DescriptionValue
        {
            // Same text as getDescription(0).
            get
            {
                return HZ_RouteDescription + " - " + HZ_RouteID;
            }
        }

        /// <summary>
        /// Is Value -> Description
        /// </summary>
        public string ValueDescription
        {
            // Same text as getDescription(1) and LongDescription.
            get
            {
                return HZ_RouteID + " - " + HZ_RouteDescription;
            }
        }

        /// <summary>
        /// Returns Description.
        /// </summary>
        public string Description
        {
            get
            {
                return HZ_RouteDescription;
            }
        }

        public string HZ_InstallationCode { get; set; }
        public string HZ_RouteID { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_RouteDescription { get; set; }
    }
}
