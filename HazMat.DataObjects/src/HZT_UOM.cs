namespace HazMat.DataObjects
{
    /// <summary>
    /// Conversion row from HZ_UOM to HZ_ToUOM; HZ_UOM is not nullable in the table but the factor
    /// and target are.
    /// </summary>
    public class HZT_UOM:BaseDataObject
    {
        public string HZ_UOM { get; set; } //  varchar(10)  No

         public string HZ_ToUOM { get; set; }//  varchar(10)  Yes           

        public double? HZ_ConvFactor { get; set; } //  float        Yes           

    }
}
