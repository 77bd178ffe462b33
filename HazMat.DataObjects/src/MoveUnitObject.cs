/*
 * Carries the inputs, results and settings of moving a unit between zones. That covers the source
 * zone or batch, the unit code entered, the destination zone, the movedUnits list, GPS text and an
 * error flag. Callers fill and read the properties, and nothing here checks that they agree.
 */
using System.Collections.Generic;

namespace HazMat.DataObjects
{
    public class MoveUnitObject : BaseDataObject
    {

        public HZP_Zone FromZoneObject { get; set; }
        public HZP_Batch_Info FromBatchObject { get; set; }
        public string UnitToMove { get; set; }
        public HZP_Zone ToZoneObject { get; set; }
        /// <summary>
        /// Null until a caller assigns a list; the class does not create one.
        /// </summary>
        public List<Storage_Xref_Waste> movedUnits { get; set; }
        public string GPS { get; set; }
        public bool HasError { get; set; }
        public string gsToZoneLabelText { get; set; }
        public bool gbResetUserOnEntry { get; set; }
        public bool gbMoveUserWithUnit { get; set; }
        public bool gbDeviceNameIsFromZone { get; set; }
        public bool gbDeviceNameIsToZone { get; set; }
        public bool gbOfferSync { get; set; }
        public bool gbDisposalRouteCheck { get; set; }
        public bool gbUnitIsClean { get; set; }
        public bool gbUnitIsEmpty { get; set; }
        public bool gbSetWasteDateReceived { get; set; }
        public string gsDefaultToUnitOrZone { get; set; }
        public bool PARAM_ResetEmptyUnits { get; set; }
        public bool PARAM_StartComplianceClockIfResetting { get; set; }


    }
}
