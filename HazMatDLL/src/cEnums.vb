''' <summary>
''' Groups the library's shared enumerations as nested types of one class, so callers name them as
''' cEnums.&lt;Type&gt;, along with one shared helper that turns a source/target flag into a padded
''' label. Most enums take implicit values counting up from 0 in declaration order. For those enums,
''' the first member is what an unassigned variable holds, and inserting a member shifts the value
''' of every later one. The exceptions carry explicit numbers: log levels, activity codes,
''' message-box results and styles, and transmit types. cEnumsCommon parses digit strings into the
''' fill, ship and quantification status enums, and its digits follow their declaration order here.
''' </summary>
Public Class cEnums
#Region " Type Properties"

    Public Enum eInstallationType
        Online
        Offline
        Both
    End Enum
    ''' <summary>
    ''' NotSet is the zero member, so a field of this type that was never assigned reads as NotSet
    ''' rather than as Text.
    ''' </summary>
    Public Enum eTextOrBinary
        NotSet
        Text
        Binary
    End Enum

    Public Enum eHazMatOrInspectorUser
        HazMat
        Inspector
        Both
        Neither
    End Enum

    Public Enum eIsSourceOrTarget
        IsSource
        IsTarget
        NotSpecified
    End Enum
    ''' <summary>
    ''' Has the same four members in the same order as eTypeOfUser, but the two are distinct types,
    ''' so passing one where the other is expected needs a conversion through their shared integer
    ''' values (Online 0 through Neither 3).
    ''' </summary>
    Public Enum eTypeOfCommonUser
        Online
        Offline
        Both
        Neither
    End Enum


    Public Enum eComponentWaste
        All
        ExcludePhantoms
        ExcludeComponents
    End Enum

    Public Enum ePhantomType
        NotComponent
        Any
    End Enum

    Public Enum eIntExt
        NotSet
        Internal
        External
    End Enum
    Public Enum eOnOrOffline
        Online
        Offline
    End Enum

    ''' <summary>
    ''' Levels start at 1, so 0 is not a named level; a default eLogType variable holds 0, and
    ''' ToString then gives "0" instead of a name.
    ''' </summary>
    Public Enum eLogType
        Err = 1
        Warning = 2
        Info = 3
        Debug = 4
    End Enum
    ''' <summary>
    ''' Returns the label padded with a space on each side so it can be spliced straight between two
    ''' words of a message, e.g. IsSource gives " Source ". NotSpecified, and any out-of-range
    ''' number cast into this enum, fall to Case Else and yield a single space, keeping the
    ''' surrounding words apart without a label.
    ''' </summary>
    Public Shared Function eIsSourceOrTarget_Description(ByVal value As eIsSourceOrTarget) As String
        Select Case value
            Case eIsSourceOrTarget.IsSource
                Return " Source "
            Case eIsSourceOrTarget.IsTarget
                Return " Target "
            Case Else
                Return " "
        End Select
    End Function
#End Region

#Region " Wasteload Enums"
    ''' <summary>
    ''' Stored as Byte, so every value must fit in 0 to 255; NotSet is 0, which is what a freshly
    ''' declared field of this type holds.
    ''' </summary>
    Public Enum enumClassifyMode As Byte
        NotSet
        Classify
        ReClassify
        NoClassify
    End Enum

    ''' <summary>
    ''' Same Byte base and zero-valued NotSet as enumClassifyMode.
    ''' </summary>
    Public Enum enumWasteSelectionMode As Byte
        NotSet
        StorageUnitMode
        TrackedItemMode
    End Enum
#End Region

#Region " Others"
    Public Enum eTypeOfTrackedItem
        BatchNo
        HazardClass
        StorageUnit
        TrackedItem
        WasteCode
        Zone
    End Enum

    Public Enum eTypeOfClassification
        Classify
        ReClassify
        DontReClassify
        Current
        Proposed
        BATCH
        Print_Receive_Labels
        Trans
        HighestHaz
    End Enum

    ''' <summary>
    ''' Codes are explicit and not contiguous: 1 to 36 are activities, 100 to 103 are logon events,
    ''' and Storage_Unit_Found is -1, outside both ranges. A new member needs its own unused number.
    ''' Without one it takes the previous value plus one: after User_Access_Denied_Invalid_Pass it
    ''' would become 104, and after Storage_Unit_Found it would become 0.
    ''' </summary>
    Public Enum eActivityCode
        Waste_Generated = 1
        Tracked_Item_Moved_Between_Storage_Units = 2
        Storage_Unit_Moved_Between_Zones = 3
        Storage_Units_Combined = 4
        Waste_Shipped = 5
        Waste_Generated_From_ERP_System = 6
        Attempted_Use_Of_Dirty_Storage_Unit = 7
        Incompatible_Combination_Attempted = 8
        Tracked_Waste_Item_Split = 9
        Receive_Intersite_Transit_Shipment = 10
        Storage_Unit_Received = 11
        Storage_Unit_Receipt_Cancelled = 12
        Waste_Reclassified_andor_Processed = 13
        Storage_Unit_Quantified = 14
        WasteCodeDeleted = 15
        WasteCodeRenamed = 16
        WasteCodeMerged = 17
        QtyDecreased = 18
        Storage_Unit_Created = 19
        Storage_Unit_Deleted = 20
        Tracked_Item_Deleted = 21
        Storage_Unit_Cleaned = 22
        Storage_Unit_Inspected = 23
        Storage_Unit_added_to_Bulk_Shipment = 24
        Tracked_Item_added_into_Bulk_Shipment = 25
        Storage_Unit_Moved_Between_Sites = 26
        Waste_Disposed = 27
        Archived_Container_Restored = 28
        Container_Missing = 29
        Container_Found = 30
        Container_Updated = 31
        Zone_Type_Updated = 32
        ' Activities 33-36 are specific to Container Software  - NOT DESKTOP!!!!
        Container_Added_to_Shipment = 33
        Container_Removed_from_Shipment = 34
        Container_Accepted = 35
        Container_Rejected = 36
        'Activities 100-103 contain logon/logoff activities
        User_Logon = 100
        User_Logoff = 101
        User_Access_Denied_Invalid_User = 102
        User_Access_Denied_Invalid_Pass = 103
        Storage_Unit_Found = -1
    End Enum

    ''' <summary>
    ''' Values 1 to 7 match the standard Visual Basic message-box result codes, so a result from
    ''' Microsoft.VisualBasic.MsgBox converts to this type by casting its integer value.
    ''' </summary>
    Public Enum MsgBoxResult
        Ok = 1
        Cancel = 2
        Abort = 3
        Retry = 4
        Ignore = 5
        Yes = 6
        No = 7
    End Enum

    ''' <summary>
    ''' Values are combined with Or, but the button sets (0 to 5) and icons (16 to 64) are numbers
    ''' inside bit fields, not single bits. Extract them with a mask rather than HasFlag:
    ''' YesNoCancel (3) contains the bits of OkCancel (1) and AbortRetryIgnore (2), and Exclamation
    ''' (48) contains Critical (16) and Question (32). For example, YesNo Or Question is 36; 36 And
    ''' 7 gives 4 (YesNo), and 36 And 112 gives 32 (Question).
    ''' </summary>
    <Flags>
    Public Enum MsgBoxStyle
        ''' <summary>
        ''' OkOnly, DefaultButton1 and ApplicationModal all equal 0, so a value cannot show which
        ''' was meant; each is implied whenever its field's bits are clear.
        ''' </summary>
        OkOnly = 0
        DefaultButton1 = 0
        ApplicationModal = 0
        OkCancel = 1
        AbortRetryIgnore = 2
        YesNoCancel = 3
        YesNo = 4
        RetryCancel = 5
        Critical = 16
        Question = 32
        Exclamation = 48
        Information = 64
        DefaultButton2 = 256
        DefaultButton3 = 512
        SystemModal = 4096
        MsgBoxHelp = 16384
        MsgBoxSetForeground = 65536
        MsgBoxRight = 524288
        MsgBoxRtlReading = 1048576
    End Enum

    Public Enum eAction_Box
        NotSet
        QuestionYesNo
        CriticalOKOnly ' all of last phrases are essential for gettinf to know type 
        ExclamationOKOnly
        QuestionOKCancel
        OKOnly
        QuestionRetryCancel
        Exclamation
        OKCancel
        Question
        Critical
        Unknown
        Style_OK
        Style_Log
        ''' <summary>
        ''' Numbering restarts here. TypeMessage, TypeAlert and TypeError are 0, 1 and 2, the same
        ''' values as NotSet, QuestionYesNo and CriticalOKOnly. Comparisons cannot tell those pairs
        ''' apart, and converting the number back to a name may give either member of a pair.
        ''' </summary>
        TypeMessage = 0
        TypeAlert
        TypeError
    End Enum

    Public Enum eTypeOfUser
        Online
        Offline
        Both
        Neither
    End Enum

    Public Enum eTypeOfZone
        AccumulationZone
        ComplianceZone
        DisposalZone
        NotSpecified
        WasherZone
    End Enum
    Public Enum eAddOrRemove
        Add
        Remove
    End Enum


    ''' <summary>
    ''' Declared in the same order as the digits "0" and "1" that cEnumsCommon.SetFillStatus maps to
    ''' Empty and NotEmpty, so each digit equals its member's integer value; "2" leaves Any.
    ''' </summary>
    Public Enum eFillStatus
        Empty
        NotEmpty
        Any
    End Enum


    Public Enum eShipBulkType
        Bulk
        NonBulk
        Any
    End Enum
    ''' <summary>
    ''' Declared in the order of the digits "0" to "2" that cEnumsCommon.SetShipStatus maps to
    ''' NotInShipment, Unshipped and Shipped, with "3" leaving Any, so each digit equals its
    ''' member's integer value.
    ''' </summary>
    Public Enum eShipStatus
        NotInShipment
        Unshipped
        Shipped
        Any
    End Enum

    Public Enum ePrinterComms
        NotWindowsDriver
        WindowsDriver
        Any
        Bluetooth
        IP
        Serial
    End Enum

    Public Enum ePrinterLanguages
        IPL
        DP
        Driver
        ZPL
        Any
    End Enum


    ''' <summary>
    ''' Solicit is pinned to 1, so Continuous is 2 and UserAction is 3; the zero held by a default
    ''' variable is none of them.
    ''' </summary>
    Public Enum eTransmitType
        Solicit = 1
        Continuous
        UserAction
    End Enum

    ''' <summary>
    ''' Yes is the zero member, so an unassigned variable of this type reads as Yes, not NotSet;
    ''' assign NotSet explicitly where "unknown" is meant.
    ''' </summary>
    Public Enum eYesNoMaybe
        Yes
        No
        NotSet
    End Enum

    Public Enum eWasteProfileMembership
        Any
        Parent
        Child
        NonMember
    End Enum

    Public Enum eClassStatus
        Classified
        Unclassified
        Any
    End Enum
    ''' <summary>
    ''' Quantified 0, Unquantified 1 and Any 2 line up with the digits "0", "1" and "2" that
    ''' cEnumsCommon.SetQuanStatus maps to them.
    ''' </summary>
    Public Enum eQuanStatus
        Quantified
        Unquantified
        Any
    End Enum

    ''' <summary>
    ''' Member names are spelled exactly like table names such as HZT_SysParams and HZT_Location
    ''' used elsewhere in the library, so ToString yields the table name. Values are list positions,
    ''' so adding a member anywhere but the end shifts the value of every member after it.
    ''' </summary>
    Public Enum eHZTs
        HZT_Audit_Activities
        HZT_Audit_Event_Activities
        HZT_Audit_Events
        HZT_Audit_Images
        HZT_Audit_Plan_Steps
        HZT_Audit_Plans
        HZT_Audit_Steps
        HZT_Audit_Triggers
        HZT_AuditIDs
        HZT_Authority_Levels
        HZT_Bill_of_Waste
        HZT_Business_Cards
        HZT_Clients
        HZT_ColumnsAudited
        HZT_Compatibility_Group
        HZT_Compatibility_Members
        HZT_Compliance_Printers
        HZT_Contracts
        HZT_Countries
        HZT_DangerousGoodsList
        HZT_DataID_EAN
        HZT_DataID_FACT
        HZT_Department
        HZT_Disposal_Recovery_Codes
        HZT_EU_Disposal_Recovery_Codes
        HZT_EWC1
        HZT_EWC2
        HZT_EWC3
        HZT_Extension_Types
        HZT_FIPS_Codes
        HZT_Fixed_Links
        HZT_Grid_Layouts
        HZT_Groups
        HZT_HCodes
        HZT_IE_Waste_Tags
        HZT_Image_Types
        HZT_Installable_Tables
        HZT_Installables
        HZT_InstParams
        HZT_Lab_Small_Codes
        HZT_LabelFormatDesign
        HZT_LabelFormatDetails
        HZT_LabelTypes
        HZT_LDR_Certification
        HZT_LDR_Constituents
        HZT_Licensed_Day_History
        HZT_Licensed_Day_Limits
        HZT_Licensed_Qty_History
        HZT_Licensed_Qty_Limits
        HZT_Licensed_Vehicle
        HZT_Licensed_Waste_Type
        HZT_Links
        HZT_Location
        HZT_Manifest_Printers
        HZT_Manifest_Unit_Codes
        HZT_Messages
        HZT_MobileAppletParams
        HZT_MobileMenusAppletDetails
        HZT_MobileMenusAppletHeader
        HZT_MobileMenusHeader
        HZT_MobileMenusSubMenuDetails
        HZT_Modules
        HZT_Notifications
        HZT_Object_Attribute_Lists
        HZT_Object_Attributes
        HZT_Object_Cert_Images
        HZT_Object_Definitions
        HZT_Object_Event_Types
        HZT_Object_Loc_Level1
        HZT_Object_Loc_Level2
        HZT_Object_Location
        HZT_Object_Reasons
        HZT_Object_Ref_Lists
        HZT_Object_Routes
        HZT_Object_Shared_Attribute_Lists
        HZT_Object_Shared_Attributes
        HZT_Object_Statuses
        HZT_Object_Types
        HZT_OnSite_Disposition
        HZT_PickUp_History
        HZT_Pickup_Products
        HZT_Pre_Waste_Applications
        HZT_Pre_Waste_Details
        HZT_Pre_Waste_Users
        HZT_PreDefined_PrePrints
        HZT_PrePrintedIDs
        HZT_Price_Book
        HZT_PrintedDocs
        HZT_Printer_Current_Status
        HZT_Printers
        HZT_PrinterStatus
        HZT_PrintQueue
        HZT_Processes
        HZT_Programs
        HZT_Programs_Granted
        HZT_Projects
        HZT_Received_Unit_Master
        HZT_Received_Unit_Reasons
        HZT_Received_Units
        HZT_ReportingBasis
        HZT_Report_Defaults
        HZT_Route_Status
        HZT_Route_Stops
        HZT_Scales
        HZT_Scheduled_Messages
        HZT_SessionVals
        HZT_Ship_Disp_Docs
        HZT_Ship_Doc_Defaults
        HZT_Ship_Doc_List
        HZT_Shipping_Defaults
        HZT_Shipping_Images
        HZT_ShippingEWC
        HZT_ShippingIDs
        HZT_SimCalc_Code
        HZT_SimCalcs
        HZT_Site
        HZT_Site_Routes
        HZT_States_Territories
        HZT_Step_Replications
        HZT_Step_Results
        HZT_Storage_Unit_History
        HZT_Storage_Unit_Status
        HZT_Storage_Unit_Types
        HZT_Storage_Units
        HZT_Sys_NextIDs
        HZT_SysParams
        HZT_SysParamsUSA
        HZT_System_Activity_Codes
        HZT_System_Activity_Types
        HZT_System_History
        HZT_System_History_Sync
        HZT_TablesAudited
        HZT_Tracked_Object_History
        HZT_Tracked_Objects
        HZT_TrackingID
        HZT_TrackingID_Extension
        HZT_TrackingID_History
        HZT_Trend_History
        HZT_Trend_Limits
        HZT_UN_Images
        HZT_UOM
        HZT_UOM_Types
        HZT_UOM_Types_ANSI_X12
        HZT_US_Disposal_Recovery_Codes
        HZT_US_State_DR_Codes
        HZT_USEPA_Form_Codes
        HZT_USEPA_Manifest_LDR_Const
        HZT_USEPA_Manifest_UOM
        HZT_USEPA_Manifest_Wastes
        HZT_USEPA_Manifests
        HZT_USEPA_Source_Codes
        HZT_USEPA_UOM_Types
        HZT_USEPA_Waste_Array
        HZT_USEPA_Waste_Codes
        HZT_USEPA_Waste_Determinations
        HZT_User_Groups
        HZT_User_History
        HZT_User_Pwd__History
        HZT_Users
        HZT_Washer_Types
        HZT_Waste_Budget_9999
        HZT_Waste_Budget_Template
        HZT_Waste_Code_SubCategory
        HZT_Waste_Cost_Detail
        HZT_Waste_Cost_Master
        HZT_Waste_Master
        HZT_Waste_State
        HZT_XRef_Product_Waste
        HZT_XRef_Waste_HCodes
        HZT_XRef_Waste_UNNumbers
        HZT_XRef_Zone_Waste
        HZT_YCodes
        HZT_ZIP_Codes
        HZT_Zone
        HZT_Zone_Types
    End Enum

    Public Enum eHazType
        Hazardous
        NonRCRA
        Universal
        NonHazardous
    End Enum


    Public Enum eUnitSizeComparison
        SameSize
        FromUnitIsBiggerThanToUnit
        ToUnitIsBiggerThanFromUnit
    End Enum

    Public Enum eDatabaseType
        Common
        User
    End Enum

    Public Enum eEditMode
        ''' <summary>
        ''' Square brackets let keywords (New here, Error and Continue below) serve as member names;
        ''' qualified uses such as eEditMode.New need no brackets.
        ''' </summary>
        [New]
        Copy
        Edit
    End Enum

    ''' <summary>
    ''' Message styles and types that the operations put into Msg_Action; a Type of 0 is success.
    ''' </summary>
    Public Enum eStyle
        MsgBox
        Alert
    End Enum

    Public Enum ePopupType
        Information
        Warning
        [Error]
    End Enum

    Public Enum eMessageTypes
        None
        ErrorMsg
    End Enum

    Public Enum eResponseType
        NO_RESPONSE
        Success_Message_Only
        ERROR_Message_Only_No_Title
    End Enum

    Public Enum Style
        Success
        [Continue]
    End Enum

    Public Enum eArchiveMethod
        ByDispositionID
        ByManifestLineItem
        ByShippingID
        ByTrackingID
        ByTransactionGroupID
        ByUnitID
    End Enum

    Public Enum eArchiveAction_Units
        MoveToHistoryOnly
        MoveToHistoryAndClearActiveUnits
        MoveToHistoryAndClearActiveUnitsDisposalValues
        MoveToHistoryAndRemoveMaster_AllUnitTypes
        MoveToHistoryAndRemoveMaster_OnlyNonPermanentUnitTypes
    End Enum


    Public Enum eArchiveAction_TrackedItems
        MoveToHistoryOnly
        MoveToHistoryAndRemoveMaster
    End Enum

#End Region

End Class
