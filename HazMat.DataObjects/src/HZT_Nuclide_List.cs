/*
 * Holds one nuclide record and exposes it for selection lists. getValue returns the nuclide code,
 * and the description members either join HZ_Nuclide and HZ_Desc with " - " in one order or the
 * other, or return HZ_Desc alone. The remaining properties are nullable numbers and text fields
 * with no logic attached.
 */
namespace HazMat.DataObjects
{
    public class HZT_Nuclide_List : BaseDataObject
    {
        /// <summary>
        /// Overrides BaseDataObject's getValue, so the nuclide code is the value returned for this
        /// type.
        /// </summary>
        public override string getValue()
        {
            return (this.HZ_Nuclide);
        }

        /// <summary>
        /// Gives the same text as ValueDescription and getDescription(1).
        /// </summary>
        public string LongDescription
        {
            get
            {
                return this.HZ_Nuclide + " - " + this.HZ_Desc;
            }
        }

        /// <summary>
        /// Format 0 gives description then code, 1 gives code then description, and any other
        /// number, including the default -1, gives HZ_Desc alone. For example, nuclide "X" with
        /// desc "Y" gives "Y - X", "X - Y" or "Y", while a null HZ_Desc with format 1 gives "X - ",
        /// because string concatenation treats null as empty.
        /// </summary>
        public string getDescription(int format = -1)
        {
            if (format == 0)
            {
                return this.HZ_Desc + " - " + this.HZ_Nuclide;
            }
            else if (format == 1)
            {
                return this.HZ_Nuclide + " - " + this.HZ_Desc;
            }
            else
            {
                return this.HZ_Desc;
            }
        }

        /// <summary>
        /// Is Description -> Value
        /// </summary>
        public string DescriptionValue
        {
            get
            {
                return HZ_Desc + " - " + HZ_Nuclide;
            }
        }

        /// <summary>
        /// Is Value -> Description
        /// </summary>
        public string ValueDescription
        {
            get
            {
                return HZ_Nuclide + " - " + HZ_Desc;
            }
        }

        /// <summary>
        /// Returns Description.
        /// </summary>
        public string Description
        {
            // Returns null when HZ_Desc is unset, unlike the joined forms, which still contain the
            // separator.
            get
            {
                return HZ_Desc;
            }
        }

        public int? HZ_RASeq { get; set; }
        public string HZ_Nuclide { get; set; }
        public string HZ_Desc { get; set; }
        public string HZ_SNM { get; set; }
        public string HZ_SourceInd { get; set; }
        public int? HZ_AtomicNbr { get; set; }
        public int? HZ_AtomicWeight { get; set; }
        /// <summary>
        /// Half-life, conversion and threshold values are nullable doubles, while the class limits
        /// are nullable ints held alongside HZ_ClassUOM.
        /// </summary>
        public double? HZ_HalfLife { get; set; }
        public double? HZ_SGConversion { get; set; }
        public int? HZ_ClassALimit { get; set; }
        public int? HZ_ClassBLimit { get; set; }
        public int? HZ_ClassCLimit { get; set; }
        public string HZ_ClassUOM { get; set; }
        public int? HZ_TableNbr { get; set; }
        public double? HZ_A1 { get; set; }
        public double? HZ_A2 { get; set; }
        /// <summary>
        /// Fields typed short? are bounded by type to -32768..32767.
        /// </summary>
        public short? HZ_RQ { get; set; }
        public string HZ_EmitterType { get; set; }
        public string HZ_Species { get; set; }
        public short? HZ_DAC { get; set; }
        public double? HZ_MaxConc { get; set; }
        public short? HZ_MaxConcGT10 { get; set; }
        public double? HZ_ActivityConcExemptMat { get; set; }
        public double? HZ_ActivityLimitExemptConsignment { get; set; }
        public short? HZ_U235EquivFactor { get; set; }
        public short? HZ_DecayHeatFactor { get; set; }
        public double? HZ_NTSAppE { get; set; }
        public short? HZ_MinQtyConcern { get; set; }
        public short? HZ_NTSU235EquivFactor { get; set; }
        public double? HZ_CAT3Threshold { get; set; }
        public double? HZ_NTSPE_GFactor { get; set; }
        public double? HZ_CAT2Threshold { get; set; }
        public string HZ_SourceDoc { get; set; }
        public double? HZ_PE_CiFactor { get; set; }
        public string HZ_ShowInLookup { get; set; }
    }
}
