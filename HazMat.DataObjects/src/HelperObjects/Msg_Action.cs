using System;

namespace HazMat.DataObjects.HelperObjects
{
    /// <summary>
    /// OK and Error are pinned to 0 and 1 so stored Type values keep their meaning.
    /// </summary>
    public enum Msg_Action_Types
    {
        OK = 0,
        Error = 1
    }    
    /// <summary>
    /// Message addressed to a user; UnitIDs and TrackingIDs are text columns that may list several
    /// IDs.
    /// </summary>
    public class Msg_Action
    {
        public string ErrorTargetID { get; set; } //   varchar(40)  Yes           

        public string Message { get; set; }//  varchar(255) Yes           

        /// <summary>
        /// Style and Type are nullable ints; Type values map onto Msg_Action_Types.
        /// </summary>
        public int? Style { get; set; } //  int          Yes           

        public int? Type { get; set; } //  int          Yes           

        public string Instruction { get; set; } //  varchar(255) Yes           
	    
        public string UnitIDs { get; set; } //  text         Yes           

        public string TrackingIDs { get; set; }//  text         Yes           

        /// <summary>
        /// Styles and types the operations give their messages; a Type of 0 is success.
        /// </summary>
        public enum eStyle
        {
            OKOnly,
            ShowMsg_No_Continue
        }

        public enum eType
        {
            Success
        }

        public enum MessageStyle
        {
            Critical_StandardMsg_AcknowledgeButtonOnly,
            Warning_StandardMsg_YesNoButton
        }

        public enum MessageType
        {
            Information_OK,
            InformationMessage,
            Information_Warning,
            ModalErrorMessage
        }

    }
}
