/*
 * Carries the state of a disposal step: the source and destination zone and batch, each as both an
 * object and a plain string, plus the units to dispose, GPS, an error flag and a disposition
 * comment. The gb and PARAM members hold configuration for which disposal paths are offered.
 */
using System.Collections.Generic;

namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class DisposeUnitObject : BaseDataObject
    {
        // from to stuff to construct the dispose screen
        public HZP_Zone FromZoneObject { get; set; }
        public string FromZone { get; set; }
        public HZP_Batch_Info FromBatchObject { get; set; }
        public string FromBatch { get; set; }
        public HZP_Zone ToZoneObject { get; set; }
        public string ToZone { get; set; }


        public List<Storage_Xref_Waste> containersToDispose { get; set; }
        public string GPS { get; set; }
        public bool HasError { get; set; }



        public string DispositionComment { get; set; }

        public bool UnitIsAssignedToASequencedBatch { get; set; }
        /// <summary>
        /// Starts at 1, which the note marks as full-container disposal, so percent estimates apply
        /// only when it is set to 0.
        /// </summary>
        public int DisposalMethod { get; set; } = 1; // 0- percent estimate. 1 - Full Container.
        /// <summary>
        /// Starts at 100, which agrees with the full-container default above it.
        /// </summary>
        public int PercentageEstimateToDispose { get; set; } = 100;
        public bool gbIsPercentageEstimage { get; set; }

        public bool gbAllowDisposealByBatch { get; set; }
        public bool gbAllowDisposealByItem { get; set; }
        public bool gbAllowDisposalByUnit { get; set; }
        public bool gbAllowDisposalByZone { get; set; }
        public bool PARAM_InBasicMode { get; set; }
        public string PARAM_DisposalZoneID { get; set; }

    }
}
