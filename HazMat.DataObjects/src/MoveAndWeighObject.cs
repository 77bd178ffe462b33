/*
 * Carries a move-and-weigh step for a single unit: its waste profile, its current and new unit of
 * measure and weight or volume, the quantity to transact and how quantified the waste is.
 * Quantities appear both as nullable decimals and as preformatted strings for display. It also
 * holds a hazard image and three PARAM flags for zone and scale configuration.
 */
using HazMat.DataObjects.HelperObjects;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class MoveAndWeighObject : BaseDataObject
    {
        public string unitID { get; set; }
        public HZP_Storage_Units unitObject { get; set; }
        public HZP_Waste_Master currentWasteProfileObject { get; set; }
        public HZT_UOM_Types currentUOMObject { get; set; }
        public HZT_UOM_Types newUOMObject { get; set; }
        public decimal? currentWeightVolume { get; set; }
        public string currentWeightVolumeFormatted { get; set; }
        /// <summary>
        /// Not nullable, so it starts at 0, whereas currentWeightVolume can be null when no weight
        /// is known.
        /// </summary>
        public decimal newWeightVolume { get; set; }
        public decimal? qtyToTransact { get; set; }
        public string qtyToTransactFormatted { get; set; }
        /// <summary>
        /// Nullable, so null means no quantified status has been assigned yet.
        /// </summary>
        public HelperObjects.Enums.eUnitWasteQuantifiedStatus? QuantifiedStatusOfWasteInUnit { get; set; }
        public byte[] primaryHazardImage { get; set; }
        public string lastWasteDescriptionValue { get; set; }

        //configuration
        public bool PARAM_DeviceIsTargetZone { get; set; }
        public bool PARAM_AllowQueryScales { get; set; }
        public bool PARAM_DisplayIfDeviceIsTargetZone { get; set; }

    }
}
