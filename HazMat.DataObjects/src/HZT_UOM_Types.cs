/*
 * Holds one unit-of-measure type row and gives read-only text views of it, built by joining
 * HZ_Description and HZ_UOMType with " - ".
 */
namespace HazMat.DataObjects
{
    public class HZT_UOM_Types : BaseDataObject
    {
        public string getDescription(int format = -1)
        {
            return HZ_Description;
        }

        public string DescriptionValue
        {
            get
            {
                // For example, a description of Weight and a type of Mass give "Weight - Mass". A
                // null part is treated as empty, so a null description gives " - Mass".
                return HZ_Description + " - " + HZ_UOMType;
            }
        }
		public string ValueDescription
        {
            get
            {
                return HZ_UOMType + " - " + HZ_Description;
            }
        }
	
		public string Description{
            get
            {
                return HZ_Description;
            }
        }
		
        public string HZ_UOM { get; set; } //  varchar(20)  No

        public string HZ_Description { get; set; } //  varchar(50)  Yes           
        
        public string HZ_UOMType { get; set; } //  varchar(20)  Yes

        public string HZ_Enabled_YN { get; set; } //  char(1)      Yes           

      
    }
}
