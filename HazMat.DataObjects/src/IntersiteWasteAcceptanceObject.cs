/*
 * Carries an intersite acceptance: the unit, target zone, shipment and disposal route, with the
 * waste profile, unit of measure and weight or volume each shown as current and new values. PARAM
 * flags decide whether the route is shown and editable. For batch acceptance, listUnitObjects
 * holds the units and a flag records whether they share one waste.
 */
using System.Collections.Generic;

namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class IntersiteWasteAcceptanceObject : BaseDataObject
    {
        public string unitID { get; set; }
        public HZP_Zone targetZoneObject { get; set; }

        // shipment details
        public HZP_ShippingIDs shipmentObject { get; set; }

        // disposal route
        public HZP_Disposal_Route_Header disposalRouteObject { get; set; }

        public HZP_Storage_Units unitObject { get; set; }
        public HZP_Waste_Master currentWasteProfileObject { get; set; }
        public HZP_Waste_Master newWasteProfileObject { get; set; }
        public HZT_UOM_Types currentUOMObject { get; set; }
        public HZT_UOM_Types newUOMObject { get; set; }
        public decimal? currentWeightVolume { get; set; }
        /// <summary>
        /// Not nullable, unlike currentWeightVolume, so it is 0 until it is set, never null.
        /// </summary>
        public decimal newWeightVolume { get; set; }

        public bool PARAM_display_DisposalRoute { get; set; }
        public bool PARAM_allowEdit_DisposalRoute { get; set; }

        // for batch accepts
        public bool allContainersAreTheSameWaste { get; set; } = true;
        /// <summary>
        /// Begins empty instead of null, so callers can add units directly.
        /// </summary>
        public List<HZP_Storage_Units> listUnitObjects { get; set; } = new List<HZP_Storage_Units>();
    }
}
