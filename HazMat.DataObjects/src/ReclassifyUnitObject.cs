using System;
using System.Collections.Generic;

namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class ReclassifyUnitObject : BaseDataObject
    {
        /// <summary>
        /// Target waste code and zone for the units being reclassified.
        /// </summary>
        public HZP_Waste_Master ToWasteCode { get; set; }
        public string ToZone { get; set; }
        /// <summary>
        /// Waste date to apply, used when gbSetWasteDate lets the user set it.
        /// </summary>
        public DateTime? WasteDate { get; set; }
        /// <summary>
        /// Both NumLabels and the nullable giNumLabels hold a label count; they are not kept in
        /// step here.
        /// </summary>
        public int NumLabels { get; set; }
        public HZP_Printers Printer { get; set; }
        public List<Storage_Xref_Waste> reclassifiedUnits { get; set; }
        public string GPS { get; set; }
        public bool HasError { get; set; }


        /// <summary>
        /// Despite the "gs" prefix this is an int holding the mode number.
        /// </summary>
        public int gsClassifyMode { get; set; }            //  '1' To Automatic Classification '2' To Manual Classification
                                                            //  '1' - the unit has been classified by the system
                                                            //  '2' - the unit has been classified by the user (manually)

        public string gsLabelFormat { get; set; }          //  Format name of Unit Label(s) to print
        public string gsLabelType { get; set; }            //  '..' to select from all formats
                                                            //  'I' - a hazard label for the existing waste in the unit (for a classify to HARARDOUS code) 
                                                            //  'NH' - a non-hazard label for the classified waste in the unit (for a classify to NON HARARDOUS code) 
        public int? giNumLabels { get; set; }
        public string gsPrinter { get; set; }              //  Printer to send print job
        public string gsProcessingActivity { get; set; }   //  The Processing Activity ID to hold the RW Classifications in the unit		
        /// <summary>
        /// An int despite the "gs" prefix.
        /// </summary>
        public int gsWasteSelectionMode { get; set; }
        public string gsDefaultWasteCode { get; set; }
        public bool gbSetWasteDate { get; set; }   //     Allow user set the waste date. Default from the DateTimeCompliance field value 
        public bool gbUSEPAReClassify { get; set; }   //  USE P.A. instead ot 'RECLASSIFY'
        public bool gbOfferTrackingIDPrint { get; set; }
        public bool gbAllPrintersForSite { get; set; }
        public bool gbOnlyUpdateUnit { get; set; }
        public bool gbLimitInHouse { get; set; }
        public bool gbLimitMixed { get; set; }

    }
}
