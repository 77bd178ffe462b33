' Creates waste into storage units, either into units that already exist or into new units that it
' builds under generated or supplied IDs. CreateWaste first runs a fixed sequence of checks:
' pre-assigned tracking ID, unit-ID count, database connection, zones, waste code, system
' percentage UOM and UOM conversion, unit type, load limits, project and compatibility. It stops
' at the first failure with an eHZ5010 status and a message tagged like "(C04)". Only then does it
' generate unit IDs and create or update units. For each unit it then writes a tracked item,
' component items for phantom wastes, history, hazard analysis and an age calculation. Option
' Compare Text makes every = and <> comparison between strings in this file case-insensitive.
Option Compare Text

Imports HazMat.DataObjects

Namespace SubRoutines
''' -----------------------------------------------------------------------------
''' Project	 : HazMatDLL
''' Class	 : SubRoutines.HZ5010
''' 
''' -----------------------------------------------------------------------------
Public Class HZ5010

#Region "ENUMS"
    ''' <summary>
    ''' Picks the branch CreateWaste takes. With 0 the waste goes into units listed in PARAM_UnitIDs
    ''' that already exist. With 1 the caller's list is replaced and PARAM_NoOfUnitsToCreate new IDs
    ''' are generated. With 2 new units are created under the listed IDs. Modes 0 and 2 both require
    ''' the list length to equal PARAM_NoOfUnitsToCreate.
    ''' </summary>
    Public Enum eTypeOfTargetUnit
        CreateToExisting = 0
        CreateToNewUnits_AutoGenUnitIDs = 1
        CreateToNewUnits_UnitIDsSpecified = 2
    End Enum

    ''' <summary>
    ''' Status codes placed in ResponseMessage.iStatusCode, which is a Short, hence the As Short
    ''' backing. Callers see the numeric values, not the declaration order. CreateWaste writes the
    ''' literal 999 for internal failures, and that equals RuntimeError. Some groups here, such as
    ''' Printer, Labels, SysParams, label-format defaults and UN numbers, are never assigned by
    ''' CreateWaste in this file.
    ''' </summary>
    Public Enum eHZ5010 As Short
        'Success
        Success = 0

        'Unknown Error
        RuntimeError = 999

        'P1 - UnitID errors
        StorageUnit_MustBeSpecified = 1
        StorageUnit_DoesNotExist = 2
        ''' <summary>
        ''' Set in modes 0 and 2 when the supplied list is Nothing or its length differs from
        ''' PARAM_NoOfUnitsToCreate. For example, two IDs with PARAM_NoOfUnitsToCreate of 3 stop
        ''' here with code 13.
        ''' </summary>
        StorageUnit_NumberOfUnitIDsDoesNotMatchNoOfUnits = 13

        'P2 - Zone errors
        Zone_MustBeSpecified = 61
        Zone_DoesNotExist = 62
        ''' <summary>
        ''' Set when the move-to zone reports that a location is required and the location taken
        ''' from CreateWasteItem.storageUnitObject is blank or whitespace.
        ''' </summary>
        StorageLocation_MustBeSpecified = 41

        'P2.1
        StorageUnit_EmptyButNotCleaned = 8
        ''' <summary>
        ''' Reaches callers only through the HZ5009 compatibility check, which runs on existing
        ''' units; HZ5009's code of the same name is translated to this one.
        ''' </summary>
        StorageUnit_EmptyRequiresCleaningButNotCleaned = 14

        'P3 - WasteCode
        WasteCode_MustBeSpecified = 81
        WasteCode_DoesNotExist = 82
        WasteCode_CannotDetermineFromProductCode = 83
        WasteCode_ClassifiedAndUnclassifiedIncompatible = 84
        ''' <summary>
        ''' Set when the waste code is phantom and its component query returns no rows, so there
        ''' would be nothing to build component tracked items from.
        ''' </summary>
        WasteCode_IsPhantomWithNoComponents = 85
        ''' <summary>
        ''' Set when the waste master record is flagged reference-only ("Y"); such codes cannot have
        ''' waste created against them.
        ''' </summary>
        WasteCode_ReferenceDataNotAllowed = 86

        'P4 - UOM
        UOM_MustBeSpecified = 121
        UOM_DoesNotExist = 122
        ''' <summary>
        ''' This and the other UOM and quantity codes are translated from the status that
        ''' HZ5015.ConvertUOMtoShippingUOM reports when it fails.
        ''' </summary>
        UOM_CannotConvertToShippingOrSecondaryUOM = 123

        'P5 - Waste Qty
        WasteQty_MustBeGreaterThanZero = 202
        WasteQty_QuantifiedAndUnquantifiedIncompatible = 203
        ''' <summary>
        ''' Set when a load-limit check comes back invalid, for new units (one check against the
        ''' unit type) or for existing units (one check per unit).
        ''' </summary>
        WasteQty_UnitLoadLimitCheckIssue = 204

        'P6 - StorageUnitType
        StorageUnitType_MustBeSpecified = 21
        ''' <summary>
        ''' Checked only when new units are created; waste going into existing units skips the
        ''' unit-type lookup.
        ''' </summary>
        StorageUnitType_DoesNotExist = 22

        'P7 - ProjectRef
        ProjectRef_DoesNotExist = 222

        'P8 - Printer
        Printer_DoesNotExist = 142

        'P9 - Labels
        Labels_InvalidInternalExternalFlag = 164
        Labels_FormatDoesNotExist = 162
        ''' <summary>
        ''' Not assigned by CreateWaste in this file; label printing is not part of the steps below.
        ''' </summary>
        Labels_InvalidNumberOfLabels = 163

        'P10
        SysParams_DefaultInternalLabelFormatNotValid = 504
        SysParams_DefaultExternalLabelFormatNotValid = 505
        SysParams_RecordDoesNotExist = 501

        'LabSmall
        LabSmall_DefaultInternalLabelFormatNotValid = 304
        LabSmall_DefaultExternalLabelFormatNotValid = 305
        LabSmall_UnitAlreadyContainsWasteWithADifferentLabSmallCode = 302
        LabSmall_NonLabSmallWasteCannotBeMixedWithLabSmallWaste = 303
        ''' <summary>
        ''' Translated from the HZ5009 code of the same name during the per-unit compatibility loop.
        ''' </summary>
        LabSmall_LabSmallWasteCannotBeMixedWithNonLabSmallWaste = 8

        'Special
        UNNumber_DoesNotExist = 282
        UNNumber_TopHazardNotInDangerousGoodsList = 283
        ''' <summary>
        ''' Translated from HZ5009 when the waste cannot be mixed with what an existing unit already
        ''' holds.
        ''' </summary>
        StorageUnit_IncompatibleWaste = 9

    End Enum

#End Region

#Region "Return VARIABLE and Helpers"

    ''' <summary>
    ''' Holds the inputs for a waste creation as one settable property per value, each backed by a
    ''' private field with its own initializer. CreateWaste below takes a CreateWasteObject instead,
    ''' so nothing in this file reads these properties.
    ''' </summary>
    Public Class cCreateWasteParameters

        ''' <summary>
        ''' Resets every field to its default. String fields get "", the Decimal and Short fields
        ''' assigned Nothing get 0, and IsLabSmall gets False. _bIP_FLAG_SetTrackingIDDateReceived
        ''' is not touched and keeps the Boolean default False, while the full constructor defaults
        ''' it to True.
        ''' </summary>
        Public Sub New()
            _sIP_Site = ""
            _sIP_WasteZone = ""
            _sIP_ProductCode = ""
            _sIP_WasteCode = ""
            _decIP_Quantity = Nothing
            _sIP_UOM = ""
            _sIP_ProjectRef = ""
            _sIP_ManuOrderNumber = ""
            _sIP_LotNo = ""
            _sIP_SampleRef = ""
            _sIP_StorageLocation = ""
            _sIP_LabelFormatName = ""
            _bIP_IsLabSmall = False

            _sIP_PreAssignedTrackingID = ""
            _sIP_StorageUnitType = ""
            _sIP_PrinterName = ""
            _iIP_NumberOfLabelsRequired = Nothing
            _sIP_UserID = ""
            _decIP_RevenuePerUOM = Nothing

            _sIP_BusinessUnit = ""
            _sIP_WIMS_OriginalJobTicketNo = ""
            _sIP_WIMS_CurrentJobTicketNo = ""
            _sIP_DisposalRouteID = ""
            _sIP_ReceiptComment = ""
        End Sub

        ''' <summary>
        ''' Resets every field exactly as the parameterless constructor does, then copies each
        ''' argument in through its property setter. decIP_RevenuePerUOM defaults to 0 because the
        ''' optional Nothing is the Decimal zero. The tracking-date flag defaults to True.
        ''' </summary>
        Public Sub New(ByVal sIP_Site As String, ByVal sIP_WasteZone As String, ByVal sIP_ProductCode As String, ByVal sIP_WasteCode As String, ByVal decIP_Quantity As Decimal, ByVal sIP_UOM As String, ByVal sIP_ProjectRef As String,
                       ByVal sIP_ManuOrderNumber As String, ByVal sIP_LotNo As String, ByVal sIP_SampleRef As String, ByVal sIP_StorageLocation As String, ByVal sIP_LabelFormatName As String, ByVal bIP_IsLabSmall As Boolean,
                       ByVal sIP_PreAssignedTrackingID As String, ByVal sIP_StorageUnitType As String, ByVal sIP_PrinterName As String, ByVal iIP_NumberOfLabelsRequired As Short, ByVal sIP_UserID As String,
                       ByVal sIP_BusinessUnit As String, ByVal sIP_WIMS_OriginalJobTicketNo As String, ByVal sIP_WIMS_CurrentJobTicketNo As String, ByVal sIP_DisposalRouteID As String, ByVal sIP_ReceiptComment As String, Optional ByVal decIP_RevenuePerUOM As Decimal = Nothing,
                       Optional ByVal bIP_FLAG_SetTrackingIDDateReceived As Boolean = True)
            _sIP_Site = ""
            _sIP_WasteZone = ""
            _sIP_ProductCode = ""
            _sIP_WasteCode = ""
            _decIP_Quantity = Nothing
            _sIP_UOM = ""
            _sIP_ProjectRef = ""
            _sIP_ManuOrderNumber = ""
            _sIP_LotNo = ""
            _sIP_SampleRef = ""
            _sIP_StorageLocation = ""
            _sIP_LabelFormatName = ""
            _bIP_IsLabSmall = False

            _sIP_PreAssignedTrackingID = ""
            _sIP_StorageUnitType = ""
            _sIP_PrinterName = ""
            _iIP_NumberOfLabelsRequired = Nothing
            _sIP_UserID = ""
            _decIP_RevenuePerUOM = Nothing

            _sIP_BusinessUnit = ""
            _sIP_WIMS_OriginalJobTicketNo = ""
            _sIP_WIMS_CurrentJobTicketNo = ""
            _sIP_DisposalRouteID = ""
            _sIP_ReceiptComment = ""

            ' These assignments must follow the reset block. Me. is needed because each parameter
            ' has the same name as its property, and without it the statement would assign the
            ' parameter to itself.
            Me.sIP_Site = sIP_Site
            Me.sIP_WasteZone = sIP_WasteZone
            Me.sIP_ProductCode = sIP_ProductCode
            Me.sIP_WasteCode = sIP_WasteCode
            Me.decIP_Quantity = decIP_Quantity
            Me.sIP_UOM = sIP_UOM
            Me.sIP_ProjectRef = sIP_ProjectRef
            Me.sIP_ManuOrderNumber = sIP_ManuOrderNumber
            Me.sIP_LotNo = sIP_LotNo
            Me.sIP_SampleRef = sIP_SampleRef
            Me.sIP_StorageLocation = sIP_StorageLocation
            Me.sIP_LabelFormatName = sIP_LabelFormatName
            Me.bIP_IsLabSmall = bIP_IsLabSmall

            Me.sIP_PreAssignedTrackingID = sIP_PreAssignedTrackingID
            Me.sIP_StorageUnitType = sIP_StorageUnitType
            Me.sIP_PrinterName = sIP_PrinterName
            Me.iIP_NumberOfLabelsRequired = iIP_NumberOfLabelsRequired
            Me.sIP_UserID = sIP_UserID
            Me.decIP_RevenuePerUOM = decIP_RevenuePerUOM

            Me.sIP_BusinessUnit = sIP_BusinessUnit
            Me.sIP_WIMS_OriginalJobTicketNo = sIP_WIMS_OriginalJobTicketNo
            Me.sIP_WIMS_CurrentJobTicketNo = sIP_WIMS_CurrentJobTicketNo
            Me.sIP_DisposalRouteID = sIP_DisposalRouteID
            Me.sIP_ReceiptComment = sIP_ReceiptComment

            ' The only value set here that has no matching line in the reset block above.
            Me.bIP_FLAG_SetTrackingIDDateReceived = bIP_FLAG_SetTrackingIDDateReceived
        End Sub

        Private _sIP_Site As String = ""
        Property sIP_Site As String
            Get
                Return _sIP_Site
            End Get
            Set(value As String)
                _sIP_Site = value
            End Set
        End Property

        Private _sIP_WasteZone As String = ""
        Property sIP_WasteZone As String
            Get
                Return _sIP_WasteZone
            End Get
            Set(value As String)
                _sIP_WasteZone = value
            End Set
        End Property

        Private _sIP_ProductCode As String = ""
        Property sIP_ProductCode As String
            Get
                Return _sIP_ProductCode
            End Get
            Set(value As String)
                _sIP_ProductCode = value
            End Set
        End Property

        Private _sIP_WasteCode As String = ""
        Property sIP_WasteCode As String
            Get
                Return _sIP_WasteCode
            End Get
            Set(value As String)
                _sIP_WasteCode = value
            End Set
        End Property

        ''' <summary>
        ''' A Decimal initialised with Nothing holds 0, so an unset quantity cannot be distinguished
        ''' from an explicit zero.
        ''' </summary>
        Private _decIP_Quantity As Decimal = Nothing
        Property decIP_Quantity As Decimal
            Get
                Return _decIP_Quantity
            End Get
            Set(value As Decimal)
                _decIP_Quantity = value
            End Set
        End Property

        Private _sIP_UOM As String = ""
        Property sIP_UOM As String
            Get
                Return _sIP_UOM
            End Get
            Set(value As String)
                _sIP_UOM = value
            End Set
        End Property

        Private _sIP_ProjectRef As String = ""
        Property sIP_ProjectRef As String
            Get
                Return _sIP_ProjectRef
            End Get
            Set(value As String)
                _sIP_ProjectRef = value
            End Set
        End Property

        Private _sIP_ManuOrderNumber As String = ""
        Property sIP_ManuOrderNumber As String
            Get
                Return _sIP_ManuOrderNumber
            End Get
            Set(value As String)
                _sIP_ManuOrderNumber = value
            End Set
        End Property

        Private _sIP_LotNo As String = ""
        Property sIP_LotNo As String
            Get
                Return _sIP_LotNo
            End Get
            Set(value As String)
                _sIP_LotNo = value
            End Set
        End Property

        Private _sIP_SampleRef As String = ""
        Property sIP_SampleRef As String
            Get
                Return _sIP_SampleRef
            End Get
            Set(value As String)
                _sIP_SampleRef = value
            End Set
        End Property

        Private _sIP_StorageLocation As String = ""
        Property sIP_StorageLocation As String
            Get
                Return _sIP_StorageLocation
            End Get
            Set(value As String)
                _sIP_StorageLocation = value
            End Set
        End Property

        Private _sIP_LabelFormatName As String = ""
        Property sIP_LabelFormatName As String
            Get
                Return _sIP_LabelFormatName
            End Get
            Set(value As String)
                _sIP_LabelFormatName = value
            End Set
        End Property

        Private _bIP_IsLabSmall As Boolean = False
        Property bIP_IsLabSmall As Boolean
            Get
                Return _bIP_IsLabSmall
            End Get
            Set(value As Boolean)
                _bIP_IsLabSmall = value
            End Set
        End Property

        Private _sIP_PreAssignedTrackingID As String = ""
        Property sIP_PreAssignedTrackingID As String
            Get
                Return _sIP_PreAssignedTrackingID
            End Get
            Set(value As String)
                _sIP_PreAssignedTrackingID = value
            End Set
        End Property

        Private _sIP_StorageUnitType As String = ""
        Property sIP_StorageUnitType As String
            Get
                Return _sIP_StorageUnitType
            End Get
            Set(value As String)
                _sIP_StorageUnitType = value
            End Set
        End Property

        Private _sIP_PrinterName As String = ""
        Property sIP_PrinterName As String
            Get
                Return _sIP_PrinterName
            End Get
            Set(value As String)
                _sIP_PrinterName = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing for a Short is 0, so "not given" and "zero labels" look the same to readers of
        ''' this property.
        ''' </summary>
        Private _iIP_NumberOfLabelsRequired As Short = Nothing
        Property iIP_NumberOfLabelsRequired As Short
            Get
                Return _iIP_NumberOfLabelsRequired
            End Get
            Set(value As Short)
                _iIP_NumberOfLabelsRequired = value
            End Set
        End Property

        Private _sIP_UserID As String = ""
        Property sIP_UserID As String
            Get
                Return _sIP_UserID
            End Get
            Set(value As String)
                _sIP_UserID = value
            End Set
        End Property

        ''' <summary>
        ''' Also 0 when unset; the full constructor's optional parameter produces the same 0.
        ''' </summary>
        Private _decIP_RevenuePerUOM As Decimal = Nothing
        Property decIP_RevenuePerUOM As Decimal
            Get
                Return _decIP_RevenuePerUOM
            End Get
            Set(value As Decimal)
                _decIP_RevenuePerUOM = value
            End Set
        End Property

        Private _sIP_BusinessUnit As String = ""
        Property sIP_BusinessUnit As String
            Get
                Return _sIP_BusinessUnit
            End Get
            Set(value As String)
                _sIP_BusinessUnit = value
            End Set
        End Property

        Private _sIP_WIMS_OriginalJobTicketNo As String = ""
        Property sIP_WIMS_OriginalJobTicketNo As String
            Get
                Return _sIP_WIMS_OriginalJobTicketNo
            End Get
            Set(value As String)
                _sIP_WIMS_OriginalJobTicketNo = value
            End Set
        End Property

        Private _sIP_WIMS_CurrentJobTicketNo As String = ""
        Property sIP_WIMS_CurrentJobTicketNo As String
            Get
                Return _sIP_WIMS_CurrentJobTicketNo
            End Get
            Set(value As String)
                _sIP_WIMS_CurrentJobTicketNo = value
            End Set
        End Property

        Private _sIP_DisposalRouteID As String = ""
        Property sIP_DisposalRouteID As String
            Get
                Return _sIP_DisposalRouteID
            End Get
            Set(value As String)
                _sIP_DisposalRouteID = value
            End Set
        End Property

        Private _sIP_ReceiptComment As String = ""
        Property sIP_ReceiptComment As String
            Get
                Return _sIP_ReceiptComment
            End Get
            Set(value As String)
                _sIP_ReceiptComment = value
            End Set
        End Property

        ''' <summary>
        ''' No initializer, so the default is False unless the full constructor runs, where the
        ''' optional parameter makes it True.
        ''' </summary>
        Private _bIP_FLAG_SetTrackingIDDateReceived As Boolean
        Property bIP_FLAG_SetTrackingIDDateReceived As Boolean
            Get
                Return _bIP_FLAG_SetTrackingIDDateReceived
            End Get
            Set(value As Boolean)
                _bIP_FLAG_SetTrackingIDDateReceived = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Carries a status code and message plus in/out values between routines. CreateWaste builds
    ''' and returns one. It also reads one back from cZone.GetTypeOfZone (RetVal, TypeOfZone) and
    ''' from HZ5014.AnalyseStorageUnitHazard (iStatusCode, sStatusMessage).
    ''' </summary>
    Public Class ResponseMessage
        ''' <summary>
        ''' Holds eHZ5010 numeric values; 0 means success and 999 means an internal failure.
        ''' </summary>
        Private m_iStatusCode As Short
        Public Property iStatusCode() As Short
            Get
                Return m_iStatusCode
            End Get
            Set(ByVal value As Short)
                m_iStatusCode = value
            End Set
        End Property
        Private m_sStatusMessage As String
        Public Property sStatusMessage() As String
            Get
                Return m_sStatusMessage
            End Get
            Set(ByVal value As String)
                m_sStatusMessage = value
            End Set
        End Property

        ''' <summary>
        ''' Not written by CreateWaste; the hazard analysis it calls receives its own local
        ''' variables for these values.
        ''' </summary>
        Private m_sMostHazardousUNNumber As String
        Public Property sMostHazardousUNNumber() As String
            Get
                Return m_sMostHazardousUNNumber
            End Get
            Set(ByVal value As String)
                m_sMostHazardousUNNumber = value
            End Set
        End Property

        Private m_sMostHazardousWasteCode As String
        Public Property sMostHazardousWasteCode() As String
            Get
                Return m_sMostHazardousWasteCode
            End Get
            Set(ByVal value As String)
                m_sMostHazardousWasteCode = value
            End Set
        End Property

        ''' <summary>
        ''' In modes 0 and 2, CreateWaste stores the caller's list object here, so the caller sees
        ''' the same List instance. In mode 1 it is replaced by a new list that the unit-ID
        ''' generation step fills, and the IDs generated so far remain in it even after a later
        ''' failure.
        ''' </summary>
        Private m_PARAM_UnitIDs As List(Of ArrayUnitIDs)
        ''' <summary>
        ''' When Creating Waste to Unit(s) being created - these are the Unit IDs that are populated in the CreateWaste(ByVal CreateWasteObject, ...) parameters
        ''' When Creating Waste to existing Unit - this is the UnitID created to
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property PARAM_UnitIDs() As List(Of ArrayUnitIDs)
            Get
                Return m_PARAM_UnitIDs
            End Get
            Set(ByVal value As List(Of ArrayUnitIDs))
                m_PARAM_UnitIDs = value
            End Set
        End Property

        ''' <summary>
        ''' Reset to 0 at the start of CreateWaste, then set to the 1-based unit index after each
        ''' unit's main tracked item is written. After a failure it therefore tells how many units
        ''' received their main item. Phantom component items are not counted.
        ''' </summary>
        Private m_PARAM_NoOfTrackedItemsCreated As Integer
        Public Property PARAM_NoOfTrackedItemsCreated() As Integer
            Get
                Return m_PARAM_NoOfTrackedItemsCreated
            End Get
            Set(ByVal value As Integer)
                m_PARAM_NoOfTrackedItemsCreated = value
            End Set
        End Property

        Private m_PARAM_NoOfUnitsToCreate As Integer
        Public Property PARAM_NoOfUnitsToCreate() As Integer
            Get
                Return m_PARAM_NoOfUnitsToCreate
            End Get
            Set(ByVal value As Integer)
                m_PARAM_NoOfUnitsToCreate = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as the caller's value and is replaced by the tracking ID of the first unit's main
        ''' tracked item, whether that ID was pre-assigned or generated.
        ''' </summary>
        Private m_TrackingIDUsed As String
        Public Property TrackingIDUsed() As String
            Get
                Return m_TrackingIDUsed
            End Get
            Set(ByVal value As String)
                m_TrackingIDUsed = value
            End Set
        End Property

        ''' <summary>
        ''' Not written by CreateWaste in this file.
        ''' </summary>
        Private m_LabelFormat As String
        ''' <summary>
        ''' Allows the label format used (a concat of formatname,lunittype & internal print command to be returned
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property LabelFormat() As String
            Get
                Return m_LabelFormat
            End Get
            Set(ByVal value As String)
                m_LabelFormat = value
            End Set
        End Property

        ''' <summary>
        ''' CreateWaste sets this only when the zone-type lookup returns an error or an invalid
        ''' result, copying that lookup's cRetval so the caller can inspect it.
        ''' </summary>
        Private m_RetVal As cRetval
        Public Property RetVal() As cRetval
            Get
                Return m_RetVal
            End Get
            Set(ByVal value As cRetval)
                m_RetVal = value
            End Set
        End Property

        ''' <summary>
        ''' Filled by cZone.GetTypeOfZone in the reply that CreateWaste reads; CreateWaste keeps the
        ''' value in a local instead of on its own response.
        ''' </summary>
        Private m_TypeOfZone As cEnums.eTypeOfZone
        Public Property TypeOfZone() As cEnums.eTypeOfZone
            Get
                Return m_TypeOfZone
            End Get
            Set(ByVal value As cEnums.eTypeOfZone)
                m_TypeOfZone = value
            End Set
        End Property

        ''' <summary>
        ''' Not assigned by CreateWaste in this file.
        ''' </summary>
        Private m_HZP_Storage_Units As HZP_Storage_Units
        Public Property HZP_Storage_Units() As HZP_Storage_Units
            Get
                Return m_HZP_Storage_Units
            End Get
            Set(ByVal value As HZP_Storage_Units)
                m_HZP_Storage_Units = value
            End Set
        End Property

        Private m_HZP_Storage_Unit_Types As HZP_Storage_Unit_Types
        Public Property HZP_Storage_Unit_Types() As HZP_Storage_Unit_Types
            Get
                Return m_HZP_Storage_Unit_Types
            End Get
            Set(ByVal value As HZP_Storage_Unit_Types)
                m_HZP_Storage_Unit_Types = value
            End Set
        End Property

    End Class
#End Region

#Region "Routine"
    ''' <summary>
    ''' This is a routine that takes the place of:
    ''' 1. Storage Unit Check-In
    ''' 2. Waste Receipt
    ''' This routine creates a new Storage Unit of the Unit Type specified (the SU may be given an autogenerated UnitID or a specified UnitID),
    ''' places in the specified qty of the waste specified (or creates the Storage Unit for Tracked Items),
    ''' updates the Storage Unit Zone and Storage location
    ''' Alternatively, the Waste can be created in an existing Storage Unit specified by UnitID.
    ''' A new Tracked Item is created for the waste specified (for non-bulk Unit types)
    ''' </summary>
    ''' <param name="CreateWasteItem">A collection of parameters - see CreateWasteObject</param>
    ''' <param name="iStatusCode">      Returns the value: ReturnCodes.Success if all elements of the object are populated and the Create Waste is successful
    '''                                                    Returns CreateWasteParameterError.<element> where the <element> is not populated
    '''                                                    otherwise returns a ReturnCode from ReturnCodes or CreateWasteInternalError</param>
    ''' <param name="sStatusMessage">   Further information about iStatusCode</param>
    ''' <param name="PARAM_TypeOfTargetUnit"> If CreateToExisting (0), the waste is created in the existing Storage Unit specified via CreateWasteItem.StorageUnit.HZ_Unit
    '''                                           If CreateToNewUnits_AutoGenUnitIDs (1), a new Storage Unit is to be created per unit no. Automatically generated UnitIDs are assigned
    '''                                           If CreateToNewUnits_UnitIDsSpecified (2), a new Storage Unit is to be created per unit no, using the Storage Units listed in PARAM_UnitIDs</param>
    ''' <param name="PARAM_NoOfUnitsToCreate">If TypeOfTargetUnit=1, this is the total no of Units that will be created
    ''' If TypeOfTargetUnit=2, this is the no of Units to create, based on the number of Unit ID's provided</param>
    ''' <param name="PARAM_UnitIDs">If TypeOfTargetUnit=0, unit waste is going into
    ''' If TypeOfTargetUnit=1, the UnitIDs to create will be returned here
    ''' If TypeOfTargetUnit=2, these ar the UnitIDs that waste will be created into</param>
    ''' <param name="PARAM_NoOfTrackedItemsCreated">The number of Tracked Items created by this routine</param>
    ''' <param name="PARAM_ComplianceDate">Date by which Waste will be treated or removed from site</param>
    ''' <param name="TrackingIDUsed">The Tracked Item ID to be used. If not populated, IF a Tracking ID is generated</param>
    ''' <param name="OfferToReprint">FALSE: If a printer is specified, the label will automatically be sent to print
    ''' TRUE: the label will not be automatically sent to print.
    ''' eHZ5010.Success will be returned AND a flag will be set to offer to reprint</param>
    ''' <remarks></remarks>
    Public Shared Async Function CreateWaste(ByVal CreateWasteItem As CreateWasteObject, ByVal iStatusCode As eHZ5010, ByVal sStatusMessage As String,
                               ByVal PARAM_TypeOfTargetUnit As eTypeOfTargetUnit, ByVal PARAM_NoOfUnitsToCreate As Integer, ByVal PARAM_UnitIDs As List(Of ArrayUnitIDs), ByVal PARAM_NoOfTrackedItemsCreated As Integer, ByVal PARAM_ComplianceDate As DateTime?,
                               Optional ByVal TrackingIDUsed As String = "", Optional ByVal OfferToReprint As Boolean = False,
                               Optional ByVal PARAM_PerformWasteSpecificCompatibilityCheck As Boolean = True, Optional PARAM_PrintViaWebService As Boolean = False,
                               Optional PARAM_Unit_MaterialType_ID As String = "", Optional PARAM_Unit_MaterialType_Desc As String = "", Optional PARAM_Unit_WasteCategory_IDs As List(Of ArrayUnitIDs) = Nothing, Optional PARAM_Unit_WasteCategory_Descriptions As List(Of ArrayUnitIDs) = Nothing,
                               Optional PARAM_PromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning As Boolean = False, Optional PARAM_ContainerCodeOfTrackedItem As String = "", Optional PARAM_TrackedItem_HazardCodes As List(Of String) = Nothing, Optional PARAM_PromptToCleanIfUnitIsEmptyDirtyAndRequiresCleaning As Boolean = False) As Task(Of ResponseMessage)

        ' This object is seeded from the caller's arguments and updated as the steps run. Every
        ' exit path returns it, including each early validation failure. Callers must check
        ' iStatusCode before relying on the unit IDs or counts.
        Dim m_ResponseMessage As ResponseMessage
        Dim sLabelFormatName As String

        Dim UnitString As String = ""

        m_ResponseMessage = New ResponseMessage
        ' The caller's status value stays in place until a failure path overwrites it or the final
        ' Success assignment runs.
        m_ResponseMessage.iStatusCode = iStatusCode
        m_ResponseMessage.sStatusMessage = sStatusMessage
        m_ResponseMessage.PARAM_NoOfUnitsToCreate = PARAM_NoOfUnitsToCreate
        m_ResponseMessage.PARAM_NoOfTrackedItemsCreated = PARAM_NoOfTrackedItemsCreated
        m_ResponseMessage.PARAM_UnitIDs = PARAM_UnitIDs
        m_ResponseMessage.TrackingIDUsed = TrackingIDUsed

        ' These reads happen before the Try block. An exception here, for example from a MoveZone,
        ' wasteCode, UOM or storageUnitType that is Nothing, reaches the caller instead of
        ' becoming status 999. Only Project and storageUnitObject are guarded below.
        Dim sHZSite As String = HazMat.Utils.Helpers.Globals.user.HZ_Site
        Dim sMoveToZone As String = CreateWasteItem.MoveZone.HZ_Zone
        Dim sCreationZone As String = CreateWasteItem.CreationZone.HZ_Zone
        Dim sWasteCode As String = CreateWasteItem.wasteCode.HZ_Waste
        Dim decQtyToTransactIP As Decimal = CreateWasteItem.QtyToTransact
        Dim sQtyUOMsApp As String = CreateWasteItem.UOM.HZ_UOM

        Dim sProjectRefApp As String = ""
        ' A missing project leaves the reference blank, so the project check later is skipped.
        If CreateWasteItem.Project IsNot Nothing Then sProjectRefApp = CreateWasteItem.Project.HZ_Project
        Dim sManuOrderNumber As String = CreateWasteItem.Order
        Dim sLotNo As String = CreateWasteItem.LotNumb
        Dim sSampleRefApp As String = CreateWasteItem.SampleRef
        Dim sStorageLocationApp As String = ""
        If CreateWasteItem.storageUnitObject IsNot Nothing Then sStorageLocationApp = CreateWasteItem.storageUnitObject.HZ_Location
        sLabelFormatName = CreateWasteItem.gsParamLabelFormatName
        Dim bParamIsLabSmallApp As Boolean = CreateWasteItem.gbParamIsLabSmall
        Dim sParamPreAssignedTrackingIDApp As String = CreateWasteItem.gsParamPreAssignedTrackingid
        Dim sStorageUnitType As String = CreateWasteItem.storageUnitType.HZ_UnitType
        Dim sParamUserID As String = HazMat.Utils.Helpers.Globals.user.HZ_User
        ' Stays 0 and is passed for both revenue arguments of every TrackingIDs_CreateRecord call
        ' below.
        Dim decParamRevenuePerUOM As Decimal = Nothing ' not used now
        ' The business unit, the two job ticket numbers and the route ID stay blank and are passed
        ' as blanks to every tracked-item record.
        Dim sParamBusinessUnit As String = ""
        Dim sParamWIMS_OriginalJobTicketNo As String = ""
        Dim sParamWIMS_CurrentJobTicketNo As String = ""
        Dim sParamRouteID As String = ""
        Dim sParamReceiptComment As String = CreateWasteItem.UserComment
        ' Passed as the date-received flag to every tracked item written, main and component
        ' alike.
        Dim bParamSetWasteDateReceived As Boolean = CreateWasteItem.gbSetWasteDateRecived

        Dim decQtyUOM As Decimal
        Dim sunitUOM As String = ""
        Dim wasteObject As HZP_Waste_Master = Nothing
        Dim sParamPreAssignedTrackingID As String = ""

        ' colBOW stays Nothing unless the waste is phantom. It is read only in the component step,
        ' under the same phantom test.
        Dim colBOW As List(Of HZP_Bill_of_Waste) = Nothing
        Dim typeOfZone As cEnums.eTypeOfZone = cEnums.eTypeOfZone.NotSpecified

        Dim bCompanyID As Boolean
        Dim bHazMat_DBName As Boolean

        ' Overrides whatever count the caller passed, so a failure before the first tracked item
        ' reports 0.
        m_ResponseMessage.PARAM_NoOfTrackedItemsCreated = 0

        ' From here on, any exception is caught at the bottom and turned into status 999 with the
        ' exception text, instead of reaching the caller.
        Try
            'P0: Initialisations
            cString.AssignEmptyStringToNothingString(sWasteCode, True)
            ' Each text input is passed through cString before validation trims or compares it.
            ' The move and creation zones are not in this list.
            cString.AssignEmptyStringToNothingString(sQtyUOMsApp, True)
            cString.AssignEmptyStringToNothingString(sProjectRefApp, True)
            cString.AssignEmptyStringToNothingString(sManuOrderNumber, True)
            cString.AssignEmptyStringToNothingString(sLotNo, True)
            cString.AssignEmptyStringToNothingString(sSampleRefApp, True)
            cString.AssignEmptyStringToNothingString(sStorageLocationApp, True)
            cString.AssignEmptyStringToNothingString(sStorageUnitType, True)
            cString.AssignEmptyStringToNothingString(sLabelFormatName, True)
            cString.AssignEmptyStringToNothingString(sParamPreAssignedTrackingIDApp, True)

            ' Tracked items are recorded in the creation zone and units are placed in the move
            ' zone. A blank creation zone falls back, so move "Z1" with creation "" puts both in
            ' "Z1".
            If String.IsNullOrWhiteSpace(sCreationZone) Then sCreationZone = sMoveToZone

            ' decQtyUOM and sunitUOM keep the quantity in the caller's own UOM; ShippingQty and
            ' ShippingUOM below hold the converted form. Load-limit checks and component
            ' quantities use the caller's form.
            decQtyUOM = decQtyToTransactIP
            sunitUOM = sQtyUOMsApp

            'P1: Validate Parameters
            'P1a:
            If sParamPreAssignedTrackingIDApp.Trim <> "" Then
                Dim TrackingIDAlreadyExists As Boolean

                ' A pre-assigned ID that already exists is rejected before the database
                ' connection, so no unit or item is created under a duplicate ID. A failed lookup
                ' (C01b) and an existing ID (C02) both return 999, but with different messages.
                If Not TrackingID_CheckExists(sParamPreAssignedTrackingIDApp, TrackingIDAlreadyExists) Then
                    m_ResponseMessage.iStatusCode = 999
                    m_ResponseMessage.sStatusMessage = "HZ5010: " & My.Resources.ResourcesNew.ERROR_Checking_Tracking_ID_Exists & " (C01b)"
                    Return m_ResponseMessage
                End If

                If TrackingIDAlreadyExists Then
                    m_ResponseMessage.iStatusCode = 999
                    m_ResponseMessage.sStatusMessage = "HZ5010: PreAssignedTrackingID already exists (C02)"
                    Return m_ResponseMessage
                End If
            End If

            'P1b: Check numbers of tracking ID numbers being passed match numbers of units being created
            Select Case PARAM_TypeOfTargetUnit
                ' Any list the caller passed is discarded; the unit-ID generation step adds one
                ' generated ID per unit to this new list.
                Case eTypeOfTargetUnit.CreateToNewUnits_AutoGenUnitIDs
                    'Specified units being auto-generated - do nothing
                    m_ResponseMessage.PARAM_UnitIDs = New List(Of ArrayUnitIDs)

                ' For example, mode 2 with PARAM_NoOfUnitsToCreate 2 and three IDs fails here.
                ' After this check, loops that index the list up to PARAM_NoOfUnitsToCreate - 1
                ' stay within its bounds.
                Case eTypeOfTargetUnit.CreateToExisting, eTypeOfTargetUnit.CreateToNewUnits_UnitIDsSpecified
                    'Units being used will be returned. check that sufficient number of units have been specified
                    If m_ResponseMessage.PARAM_UnitIDs Is Nothing OrElse m_ResponseMessage.PARAM_UnitIDs.Count <> m_ResponseMessage.PARAM_NoOfUnitsToCreate Then
                        m_ResponseMessage.iStatusCode = eHZ5010.StorageUnit_NumberOfUnitIDsDoesNotMatchNoOfUnits
                        m_ResponseMessage.sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(m_ResponseMessage.iStatusCode) & " (C02.1)"
                        Return m_ResponseMessage
                    End If

            End Select

            'P1c: Connect to Database      
            If Not ConnectToHazMatDatabase(bCompanyID, bHazMat_DBName) Then
                m_ResponseMessage.iStatusCode = 999
                m_ResponseMessage.sStatusMessage = "HZ5010: Error connecting to the database (C03)"
                Return m_ResponseMessage
            End If

            'P2a: validate Zone and storage location
            If sMoveToZone.Trim = "" Then
                ' Trim makes a whitespace-only move zone count as blank.
                m_ResponseMessage.iStatusCode = eHZ5010.Zone_MustBeSpecified
                m_ResponseMessage.sStatusMessage = My.Resources.ResourcesNew.ERROR_Zone_not_Specified_for_Unit & " (C04)"
                Return m_ResponseMessage
            End If

            ' Can only be blank here if the move zone was also blank, because of the fallback
            ' above; in practice this is reached only after that check has passed.
            If sCreationZone.Trim = "" Then
                m_ResponseMessage.iStatusCode = eHZ5010.Zone_MustBeSpecified
                m_ResponseMessage.sStatusMessage = My.Resources.ResourcesNew.ERROR_Zone_not_Specified_for_Tracked_Item & " (C04.1)"
                Return m_ResponseMessage
            End If

            'It is allowed to create units and tracked item into different zones.
            Dim bZoneExists As Boolean, bLocationRequired As Boolean
            ' Zone_CheckExists returns False when the lookup itself fails. Its two output flags
            ' say whether the zone exists and whether units placed in it need a storage location.
            If Not Zone_CheckExists(sHZSite, sMoveToZone, bZoneExists, bLocationRequired) Then
                m_ResponseMessage.iStatusCode = 999
                m_ResponseMessage.sStatusMessage = "HZ5010: Error in Zone_CheckExists() (C05)"
                Return m_ResponseMessage
            End If

            If Not bZoneExists Then
                m_ResponseMessage.iStatusCode = eHZ5010.Zone_DoesNotExist
                m_ResponseMessage.sStatusMessage = My.Resources.ResourcesNew.ERROR_Waste_Zone_Specified_for_Unit_not_Valid & " (C06)"
                Return m_ResponseMessage
            End If

            ' The location requirement comes from the move zone, because that is where the unit
            ' and its location are recorded.
            If bLocationRequired Then
                If sStorageLocationApp.Trim = "" Then
                    m_ResponseMessage.iStatusCode = eHZ5010.StorageLocation_MustBeSpecified
                    m_ResponseMessage.sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(m_ResponseMessage.iStatusCode) & " (C07)"
                    Return m_ResponseMessage
                End If
            End If

            ' The creation zone is checked only for existence. The bLocationRequired this call
            ' returns overwrites the earlier value and is not read again.
            If Not Zone_CheckExists(sHZSite, sCreationZone, bZoneExists, bLocationRequired) Then
                m_ResponseMessage.iStatusCode = 999
                m_ResponseMessage.sStatusMessage = "HZ5010: Error in Zone_CheckExists() (C07.1)"
                Return m_ResponseMessage
            End If

            If Not bZoneExists Then
                m_ResponseMessage.iStatusCode = eHZ5010.Zone_DoesNotExist
                m_ResponseMessage.sStatusMessage = "The Waste Zone specified for the Tracked Item is not valid. (C07.2)"
                Return m_ResponseMessage
            End If

            Dim rv1 As cRetval = Nothing
            ' Only the move zone's type is looked up. A lookup error becomes 999 and an invalid
            ' result becomes Zone_DoesNotExist; in both cases the lookup's cRetval is copied onto
            ' the response.
            Dim smtZoneReply As ResponseMessage = Await cZone.GetTypeOfZone(sMoveToZone)
            If smtZoneReply.RetVal.IsError Then
                m_ResponseMessage.RetVal = smtZoneReply.RetVal
                m_ResponseMessage.iStatusCode = 999
                m_ResponseMessage.sStatusMessage = "HZ5010: (C07.3) " & smtZoneReply.RetVal.Message
                Return m_ResponseMessage
            End If

            If smtZoneReply.RetVal.IsInvalid Then
                m_ResponseMessage.RetVal = smtZoneReply.RetVal
                m_ResponseMessage.iStatusCode = eHZ5010.Zone_DoesNotExist
                m_ResponseMessage.sStatusMessage = "HZ5010: (C07.4) " & smtZoneReply.RetVal.Message
                Return m_ResponseMessage
            End If

            ' Later decides, per tracked item, whether its compliance date is set: any zone type
            ' other than NotSpecified qualifies.
            typeOfZone = smtZoneReply.TypeOfZone

            'p3a: validate wastecode
            wasteObject = CreateWasteItem.wasteCode
            ' Under Option Compare Text a lowercase "p" also marks phantom. The components are
            ' loaded now so that a phantom without components fails before anything is written.
            If wasteObject.HZ_Phantom = "P" Then
                Dim wastetList As New List(Of HZP_Bill_of_Waste)
                ' Loads the bill-of-waste rows whose component codes and per-unit quantities drive
                ' the component tracked items created for each unit later.
                If Not ExecuteQuery(Of HZP_Bill_of_Waste)(SQLs.Query.WasteCode_SelectComponents(wasteObject.HZ_Waste), wastetList, "U") Then
                    m_ResponseMessage.iStatusCode = 999
                    m_ResponseMessage.sStatusMessage = "HZ5010: Error in WasteCode_SelectComponents (C13A)"
                    Return m_ResponseMessage
                End If
                colBOW = wastetList
                If colBOW.Count = 0 Then
                    m_ResponseMessage.iStatusCode = eHZ5010.WasteCode_IsPhantomWithNoComponents
                    m_ResponseMessage.sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(m_ResponseMessage.iStatusCode) & " (C13B)"
                    Return m_ResponseMessage
                End If
                wastetList = Nothing
            End If

            If wasteObject.HZ_ReferenceOnly = "Y" Then
                m_ResponseMessage.iStatusCode = eHZ5010.WasteCode_ReferenceDataNotAllowed
                ' String.Format inserts the waste code into the description for code 86 wherever
                ' that text has a {0} placeholder.
                m_ResponseMessage.sStatusMessage = String.Format(ReturnCodes.GetDescriptionForReturnCode(m_ResponseMessage.iStatusCode) & " (C13C)", wasteObject.HZ_Waste)
                Return m_ResponseMessage
            End If

            'P4a: Make sure we can get the percentage UOM
            Dim tSP As List(Of HZT_SysParams)
            Dim sVar As String
            ' Reads the system parameter naming the percentage UOM. It decides whether quantities
            ' are converted and which load-limit check runs.
            tSP = New List(Of HZT_SysParams)
            If Not ExecuteQuery(Of HZT_SysParams)(SQLs.Query.SystemParams_Retrieve_PercentageUOM, tSP, "U") Then
                m_ResponseMessage.iStatusCode = 999
                m_ResponseMessage.sStatusMessage = "HZ5010: Error retrieving SystemParams_Retrieve_PercentageUOM (C14)"
                Return m_ResponseMessage
            End If

            ' An empty result is treated as an internal failure, because the
            ' unquantified/quantified decisions below cannot be made without it.
            If tSP.Count = 0 Then
                m_ResponseMessage.iStatusCode = 999
                m_ResponseMessage.sStatusMessage = "HZ5010: No rows returned from SystemParams_Retrieve_PercentageUOM (C15)"
                Return m_ResponseMessage
            End If

            'we have a percentage UOM
            sVar = tSP.Item(0).HZ_PercentageUOM.ToString.ToUpper

            ' Only the first row's value is kept, upper-cased into sVar, so later comparisons
            ' against it ignore case.
            tSP = Nothing
            '-----------to calculate the percentage of mixed waste ----------------

            Dim ShippingQty As Decimal
            ' When the caller's UOM equals the percentage UOM, the quantity passes through
            ' unchanged. For example, 0.3 in that UOM gives a ShippingQty of 0.3 in the same UOM.
            ' Every other UOM goes through HZ5015 conversion.
            Dim ShippingUOM As String

            'P4b: Convert QtyToTransact to shipping unit
            If sQtyUOMsApp.ToUpper = sVar.ToUpper Then
                'All applications should always calculate percentages as Decimals. (applications should not send percentages as percentageUOM)
                ShippingQty = decQtyToTransactIP
                ShippingUOM = sQtyUOMsApp
            Else
                Dim lStatusCode As HZ5015.eHZ5015Status
                Dim sStatusMessage2 As String
                sStatusMessage2 = ""

                ' Converts the caller's quantity for the given waste code into its shipping UOM.
                ' On False, lStatusCode explains the failure and is translated below into the
                ' eHZ5010 code of the same meaning.
                If Not HZ5015.ConvertUOMtoShippingUOM(sWasteCode, sQtyUOMsApp, decQtyToTransactIP, ShippingQty, ShippingUOM, lStatusCode, sStatusMessage2) Then
                    ' Set first so that the mapped UOM, waste and quantity cases return HZ5015's
                    ' own message; the runtime and unmapped cases replace it below.
                    m_ResponseMessage.sStatusMessage = sStatusMessage2
                    Select Case lStatusCode
                        Case HZ5015.eHZ5015Status.RuntimeError
                            m_ResponseMessage.sStatusMessage = "HZ5010: Error within HZ5015.ConvertUOMtoShippingUOM(). " & sStatusMessage2 & " (C15a)"
                            m_ResponseMessage.iStatusCode = 999
                        Case HZ5015.eHZ5015Status.UOM_CannotConvertToShippingOrSecondaryUOM
                            m_ResponseMessage.iStatusCode = eHZ5010.UOM_CannotConvertToShippingOrSecondaryUOM
                        Case HZ5015.eHZ5015Status.UOM_DoesNotExist
                            m_ResponseMessage.iStatusCode = eHZ5010.UOM_DoesNotExist
                        Case HZ5015.eHZ5015Status.UOM_MustBeSpecified
                            m_ResponseMessage.iStatusCode = eHZ5010.UOM_MustBeSpecified
                        Case HZ5015.eHZ5015Status.WasteCode_DoesNotExist
                            m_ResponseMessage.iStatusCode = eHZ5010.WasteCode_DoesNotExist
                        Case HZ5015.eHZ5015Status.WasteCode_MustBeSpecified
                            m_ResponseMessage.iStatusCode = eHZ5010.WasteCode_MustBeSpecified
                        Case HZ5015.eHZ5015Status.WasteQty_MustBeGreaterThanZero
                            m_ResponseMessage.iStatusCode = eHZ5010.WasteQty_MustBeGreaterThanZero
                        Case Else
                            ' A False result paired with SUCCESS is inconsistent and is reported
                            ' as 999 with its own tag. Any other unmapped status is reported as
                            ' 999 with the status name appended.
                            If lStatusCode = HZ5015.eHZ5015Status.SUCCESS Then
                                m_ResponseMessage.sStatusMessage = "HZ5015.ConvertUOMtoShippingUOM returned False but status SUCCESS. (C15b)"
                            Else
                                m_ResponseMessage.sStatusMessage = "Could not convert the UOM to the Shipping UOM. " & sStatusMessage2 & lStatusCode.ToString & " (C15c)"
                            End If
                            m_ResponseMessage.iStatusCode = 999
                    End Select
                    Return m_ResponseMessage
                End If
            End If

            'P5a: Check we have an Array of units populated
            If PARAM_TypeOfTargetUnit <> eTypeOfTargetUnit.CreateToNewUnits_AutoGenUnitIDs Then
                ' The count check earlier already required the list length to equal
                ' PARAM_NoOfUnitsToCreate. What this adds is rejecting an empty list when that
                ' number is 0.
                If m_ResponseMessage.PARAM_UnitIDs Is Nothing OrElse m_ResponseMessage.PARAM_UnitIDs.Count = 0 Then
                    m_ResponseMessage.iStatusCode = eHZ5010.StorageUnit_MustBeSpecified
                    m_ResponseMessage.sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(m_ResponseMessage.iStatusCode) & " (C18)"
                    Return m_ResponseMessage
                End If
            End If

            'P5c: Make sure StorageUnitType is specified
            If PARAM_TypeOfTargetUnit <> eTypeOfTargetUnit.CreateToExisting Then
                ' The unit type is required only when new units are built; waste going into
                ' existing units relies on the units as they are.
                If sStorageUnitType.Trim = "" Then
                    m_ResponseMessage.iStatusCode = eHZ5010.StorageUnitType_MustBeSpecified
                    m_ResponseMessage.sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(m_ResponseMessage.iStatusCode) & " (C19)"
                    Return m_ResponseMessage
                End If

                ' The bZoneExists variable is reused here to receive whether the unit type exists.
                If Not UnitType_CheckExists(sStorageUnitType, bZoneExists) Then
                    m_ResponseMessage.iStatusCode = 999
                    m_ResponseMessage.sStatusMessage = "HZ5010: Error in UnitType_CheckExists() (C20)"
                    Return m_ResponseMessage
                End If

                If Not bZoneExists Then
                    m_ResponseMessage.iStatusCode = eHZ5010.StorageUnitType_DoesNotExist
                    m_ResponseMessage.sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(m_ResponseMessage.iStatusCode) & " (C21)"
                    Return m_ResponseMessage
                End If
            End If

            'P5d: Check Load limit of Storage Unit: 
            Dim smtReply2 As cRetval

            ' For new units a single check is enough. No unit ID is passed, only the unit type,
            ' because every new unit receives the same quantity. The percentage UOM selects the
            ' unquantified check; anything else uses the quantified one with the caller's UOM.
            If PARAM_TypeOfTargetUnit <> eTypeOfTargetUnit.CreateToExisting Then
                'Checking Load limit for all new units
                If sQtyUOMsApp.ToUpper = sVar.ToUpper Then
                    smtReply2 = CheckLoadLimit_Unquantified(decQtyUOM, "", sStorageUnitType, True, False)
                Else
                    smtReply2 = modCommonFuncs.CheckLoadLimit_Quantified(decQtyUOM, sunitUOM, "", sStorageUnitType, True, True, False)
                End If

                If smtReply2.IsError Then
                    m_ResponseMessage.iStatusCode = 999
                    m_ResponseMessage.sStatusMessage = "HZ5010: Error performing Unit Load Limit check. (C21.1)"
                    Return m_ResponseMessage
                End If

                If smtReply2.IsInvalid Then
                    m_ResponseMessage.iStatusCode = eHZ5010.WasteQty_UnitLoadLimitCheckIssue
                    If String.IsNullOrWhiteSpace(smtReply2.Message) Then
                        m_ResponseMessage.sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(m_ResponseMessage.iStatusCode) & " (C21.2)"
                    Else
                        m_ResponseMessage.sStatusMessage = smtReply2.Message & " (C21.4)"
                    End If
                    Return m_ResponseMessage
                End If

            Else
                'Checking Load limit for existing units
                For i = 1 To PARAM_NoOfUnitsToCreate
                    ' Existing units are checked one at a time by ID, and the first unit that
                    ' fails stops the routine before anything is written. The unquantified call
                    ' still passes sStorageUnitType; the quantified call passes a blank type.
                    If sQtyUOMsApp.ToUpper = sVar.ToUpper Then
                        smtReply2 = CheckLoadLimit_Unquantified(decQtyUOM, m_ResponseMessage.PARAM_UnitIDs(i - 1).UnitID.ToString, sStorageUnitType, True, False)
                    Else
                        smtReply2 = modCommonFuncs.CheckLoadLimit_Quantified(decQtyUOM, sunitUOM, m_ResponseMessage.PARAM_UnitIDs(i - 1).UnitID.ToString, "", True, True, False)
                    End If

                    If smtReply2.IsError Then
                        m_ResponseMessage.iStatusCode = 999
                        m_ResponseMessage.sStatusMessage = "HZ5010: Error performing Unit Load Limit check. (C21.3)"
                        Return m_ResponseMessage
                    End If

                    If smtReply2.IsInvalid Then
                        m_ResponseMessage.iStatusCode = eHZ5010.WasteQty_UnitLoadLimitCheckIssue
                        If String.IsNullOrWhiteSpace(smtReply2.Message) Then
                            m_ResponseMessage.sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(m_ResponseMessage.iStatusCode) & " (C21.4)"
                        Else
                            m_ResponseMessage.sStatusMessage = smtReply2.Message & " (C21.4)"
                        End If
                        Return m_ResponseMessage
                    End If
                Next
            End If

            'P6a: Validate ProjectRef
            If sProjectRefApp.Trim <> "" Then
                ' Runs only when a project was supplied; bZoneExists is reused again, this time to
                ' receive whether the project exists.
                If Not ProjectRef_CheckExists(sProjectRefApp, bZoneExists) Then
                    m_ResponseMessage.iStatusCode = 999
                    m_ResponseMessage.sStatusMessage = "HZ5010: Error in ProjectRef_CheckExists() (C30)"
                    Return m_ResponseMessage
                End If

                If Not bZoneExists Then
                    m_ResponseMessage.iStatusCode = eHZ5010.ProjectRef_DoesNotExist
                    m_ResponseMessage.sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(m_ResponseMessage.iStatusCode) & " (C31)"
                    Return m_ResponseMessage
                End If
            End If

            'P7: validate that wastecode is compatible with the intended storage unit
            Dim retStr As HZ5009.ResultsOfRoutine
            ' Holds HZ5009's result for the unit being checked; a failing result's message is
            ' returned to the caller as-is.
            Dim bFlag As Boolean
            Dim iCnt As Integer

            'if mixing non compatible then error 
            'if mixing compatible then success for existing unit--------
            If PARAM_TypeOfTargetUnit = eTypeOfTargetUnit.CreateToExisting Then

                ' Compatibility is checked only for existing units, since new units start empty.
                ' Each unit in the list is checked in order and the first failure ends the
                ' routine, so no unit is changed unless all of them pass.
                bFlag = False
                Dim looopsize As Integer
                looopsize = PARAM_NoOfUnitsToCreate

                For iCnt = 1 To looopsize
                    bFlag = False
                    ' Passes the waste code, the unit ID, the LabSmall flag, the caller's UOM, the
                    ' user and the site, plus the caller's choices. These choices are whether to
                    ' run the waste-specific check and whether to prompt to proceed or clean when
                    ' the unit is empty, dirty and needs cleaning.
                    retStr = Await HZ5009.CheckWasteCompatability(sWasteCode, m_ResponseMessage.PARAM_UnitIDs(iCnt - 1).UnitID.ToString, bParamIsLabSmallApp, sQtyUOMsApp, sParamUserID,
                                                           sHZSite, PARAM_PerformWasteSpecificCompatibilityCheck, False,
                                                           PARAM_PromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning, True,
                                                           PARAM_PromptToCleanIfUnitIsEmptyDirtyAndRequiresCleaning)

                    ' Each HZ5009 failure listed below becomes the eHZ5010 code of the same name
                    ' and sets bFlag, so the routine returns HZ5009's message.
                    If retStr.ReturnCode <> HZ5009.eHZ5009.Success Then
                        Select Case retStr.ReturnCode
                            Case HZ5009.eHZ5009.WasteCode_MustBeSpecified : m_ResponseMessage.iStatusCode = eHZ5010.WasteCode_MustBeSpecified : bFlag = True
                            Case HZ5009.eHZ5009.WasteCode_DoesNotExist : m_ResponseMessage.iStatusCode = eHZ5010.WasteCode_DoesNotExist : bFlag = True
                            Case HZ5009.eHZ5009.StorageUnit_DoesNotExist : m_ResponseMessage.iStatusCode = eHZ5010.StorageUnit_DoesNotExist : bFlag = True
                            Case HZ5009.eHZ5009.StorageUnit_EmptyRequiresCleaningButNotCleaned : m_ResponseMessage.iStatusCode = eHZ5010.StorageUnit_EmptyRequiresCleaningButNotCleaned : bFlag = True
                            Case HZ5009.eHZ5009.LabSmall_LabSmallWasteCannotBeMixedWithNonLabSmallWaste : m_ResponseMessage.iStatusCode = eHZ5010.LabSmall_LabSmallWasteCannotBeMixedWithNonLabSmallWaste : bFlag = True
                            Case HZ5009.eHZ5009.LabSmall_UnitAlreadyContainsWasteWithADifferentLabSmallCode : m_ResponseMessage.iStatusCode = eHZ5010.LabSmall_UnitAlreadyContainsWasteWithADifferentLabSmallCode : bFlag = True
                            Case HZ5009.eHZ5009.LabSmall_NonLabSmallWasteCannotBeMixedWithLabSmallWaste : m_ResponseMessage.iStatusCode = eHZ5010.LabSmall_NonLabSmallWasteCannotBeMixedWithLabSmallWaste : bFlag = True
                            Case HZ5009.eHZ5009.WasteQty_QuantifiedAndUnquantifiedIncompatible : m_ResponseMessage.iStatusCode = eHZ5010.WasteQty_QuantifiedAndUnquantifiedIncompatible : bFlag = True
                            Case HZ5009.eHZ5009.WasteCode_ClassifiedAndUnclassifiedIncompatible : m_ResponseMessage.iStatusCode = eHZ5010.WasteCode_ClassifiedAndUnclassifiedIncompatible : bFlag = True
                            Case HZ5009.eHZ5009.StorageUnit_IncompatibleWaste : m_ResponseMessage.iStatusCode = eHZ5010.StorageUnit_IncompatibleWaste : bFlag = True
                            Case HZ5009.eHZ5009.RuntimeError : m_ResponseMessage.iStatusCode = eHZ5010.RuntimeError : bFlag = True

                            Case HZ5009.eHZ5009.Success
                                ' do nothing

                            Case Else
                                ' An unexpected code is rewritten to RuntimeError. The bFlag
                                ' branch below therefore replaces the text set on the next lines
                                ' with the C32 message followed by HZ5009's message.
                                retStr.ReturnCode = HZ5009.eHZ5009.RuntimeError
                                m_ResponseMessage.iStatusCode = eHZ5010.RuntimeError
                                m_ResponseMessage.sStatusMessage = "HZ5010: Error within HZ5009.CheckWasteCompatability()Unexpected return value from HZ5009 " & retStr.ReturnCode.ToString
                                bFlag = True
                        End Select

                        If bFlag = True Then
                            If retStr.ReturnCode = HZ5009.eHZ5009.RuntimeError Then
                                m_ResponseMessage.sStatusMessage = "HZ5010: Error within HZ5009.CheckWasteCompatability(). " & vbNewLine & retStr.Message & " (C32)"
                            Else
                                m_ResponseMessage.sStatusMessage = retStr.Message
                            End If
                            Return m_ResponseMessage
                        End If
                    End If
                Next iCnt
            End If

            'P8: Generate Unit Numbers for new units being created
            If PARAM_TypeOfTargetUnit = eTypeOfTargetUnit.CreateToNewUnits_AutoGenUnitIDs Then

                ' Holds the previously generated ID, which is fed into the next NextStorageUnitID
                ' call; the first call receives "".
                Dim sNextID As String = ""
                For i = 1 To PARAM_NoOfUnitsToCreate
                    ' Three units give three calls in sequence. Each result is appended, so the
                    ' list ends with three IDs in generation order. A failure partway through
                    ' leaves the IDs generated so far in the list.
                    Dim nxtid = Await cClientNextIDs.NextStorageUnitID(sNextID, sStorageUnitType)

                    rv1 = nxtid.retval
                    sNextID = nxtid.NextID

                    If Not rv1.IsValid Then
                        m_ResponseMessage.iStatusCode = 999
                        m_ResponseMessage.sStatusMessage = rv1.Message & " (C36)"
                        Return m_ResponseMessage
                    End If

                    m_ResponseMessage.PARAM_UnitIDs.Add(New ArrayUnitIDs With {.UnitID = sNextID})
                Next
            End If

            'P9: Create Storage Unit if it didn't already exist
            If PARAM_TypeOfTargetUnit <> eTypeOfTargetUnit.CreateToExisting Then
                ' Every new unit is created with "N" for the empty flag and blank most-hazardous
                ' UN number and waste code.
                Dim sEmpty As String = "N"
                Dim sMostHazUNNumber As String = ""
                Dim sMostHazWasteCode As String = ""
                Dim j As Integer

                ' Each new unit is created in the move zone and storage location, then gets its
                ' compliance date and waste categories, before any tracked item is written. A
                ' failure at one unit leaves the units already created in place.
                For j = 1 To m_ResponseMessage.PARAM_UnitIDs.Count
                    ' The unit's creation comment is the receipt comment, and the material type ID
                    ' and GPS value are passed straight from the inputs.
                    Dim smtRawRetval2 = Await cUnit.CreateUnit(m_ResponseMessage.PARAM_UnitIDs.Item(j - 1).UnitID.ToString, sHZSite, sMoveToZone, sStorageLocationApp, sStorageUnitType, sEmpty, sMostHazUNNumber, sMostHazWasteCode, _
                                                        "", _
                                                        "", _
                                                        "", _
                                                        sParamReceiptComment, _
                                                               PARAM_Unit_MaterialType_ID, CreateWasteItem.GPS)

                    rv1 = smtRawRetval2
                    If Not rv1.IsValid Then
                        m_ResponseMessage.iStatusCode = 999
                        m_ResponseMessage.sStatusMessage = rv1.Message & " (C37)"
                        Return m_ResponseMessage
                    End If

                    'P9a: Set Unit Compliance Date
                    If PARAM_ComplianceDate.HasValue Then

                        ' New units have the compliance date set outright, passing True. Existing
                        ' units instead go through SetDateTimeTimeComplianceIfNewDateIsOlder,
                        ' passing False.
                        smtRawRetval2 = Await cUnit.StorageUnit_SetDateTimeCompliance(m_ResponseMessage.PARAM_UnitIDs.Item(j - 1).UnitID, PARAM_ComplianceDate, True)

                        rv1 = smtRawRetval2
                        If Not rv1.IsValid Then
                            m_ResponseMessage.iStatusCode = 999
                            m_ResponseMessage.sStatusMessage = rv1.Message & " (C37.1)"
                            Return m_ResponseMessage
                        End If
                    End If

                    'P9b: Add waste MaterialTypeDesc to the Unit
                    If Not (PARAM_Unit_WasteCategory_IDs Is Nothing) Then
                        If PARAM_Unit_WasteCategory_IDs.Count > 0 Then
                            Dim i3 As Integer
                            For i3 = 0 To PARAM_Unit_WasteCategory_IDs.Count - 1
                                ' Category IDs and descriptions are paired by index. If a
                                ' descriptions list is given but is shorter than the IDs list,
                                ' Item throws and the Catch block returns 999. Without a
                                ' descriptions list, each category gets a blank description.
                                smtRawRetval2 = Await cUnit.CreateUnitWasteCategoryXRef_IfDoesntExist(m_ResponseMessage.PARAM_UnitIDs.Item(j - 1).UnitID.ToString, PARAM_Unit_WasteCategory_IDs.Item(i3).ToString, If(PARAM_Unit_WasteCategory_Descriptions IsNot Nothing, PARAM_Unit_WasteCategory_Descriptions.Item(i3).ToString, "").ToString)

                                rv1 = smtRawRetval2
                                If Not rv1.IsValid Then
                                    m_ResponseMessage.iStatusCode = 999
                                    m_ResponseMessage.sStatusMessage = rv1.Message & " (C37.3)"
                                    Return m_ResponseMessage
                                End If
                            Next
                        End If
                    End If

                Next

            Else

                'We can assume that units passed were already created
                Dim j As Integer
                ' These units are not created again. They only receive the compliance date and the
                ' waste categories.
                For j = 1 To m_ResponseMessage.PARAM_NoOfUnitsToCreate

                    'P9a: Set Unit Compliance Date
                    If PARAM_ComplianceDate.HasValue Then
                        ' Unlike the new-unit branch, this calls
                        ' SetDateTimeTimeComplianceIfNewDateIsOlder with the unit ID as text.
                        Dim smtRawRetval2 = Await cUnit.SetDateTimeTimeComplianceIfNewDateIsOlder(m_ResponseMessage.PARAM_UnitIDs.Item(j - 1).UnitID.ToString, PARAM_ComplianceDate.Value, False)
                        rv1 = smtRawRetval2
                        If Not rv1.IsValid Then
                            m_ResponseMessage.iStatusCode = 999
                            m_ResponseMessage.sStatusMessage = rv1.Message & " (C37.4)"
                            Return m_ResponseMessage
                        End If
                    End If

                    'P9b: Add waste MaterialTypeDesc to the Unit
                    If Not (PARAM_Unit_WasteCategory_IDs Is Nothing) Then
                        If PARAM_Unit_WasteCategory_IDs.Count > 0 Then
                            Dim i3 As Integer
                            For i3 = 0 To PARAM_Unit_WasteCategory_IDs.Count - 1

                                ' Uses the same index pairing of category IDs and descriptions as
                                ' the new-unit branch; only the error tag differs.
                                Dim smtRawRetval2 = Await cUnit.CreateUnitWasteCategoryXRef_IfDoesntExist(m_ResponseMessage.PARAM_UnitIDs.Item(j - 1).UnitID.ToString, PARAM_Unit_WasteCategory_IDs.Item(i3).ToString, If(PARAM_Unit_WasteCategory_Descriptions IsNot Nothing, PARAM_Unit_WasteCategory_Descriptions.Item(i3).ToString, "").ToString)

                                rv1 = smtRawRetval2
                                If Not rv1.IsValid Then
                                    m_ResponseMessage.iStatusCode = 999
                                    m_ResponseMessage.sStatusMessage = rv1.Message & " (C37.7)"
                                    Return m_ResponseMessage
                                End If
                            Next
                        End If
                    End If

                Next

            End If

            'P10: Create NEW TRACKED ITEM (unless bulk type)
            'P10a: Create NEW TRACKED ITEM where Unit original existed (even if already Non-Bulk then we should now always create a Tracked Item per event)
            Dim intJ2 As Integer
            ' For each unit in list order, the steps run as follows. Write the main tracked item
            ' and its history. Set the item's compliance date and hazard codes. Write phantom
            ' component items. For existing units, mark the unit dirty and move it if needed. Then
            ' run the hazard analysis and the age calculation.
            For intJ2 = 1 To m_ResponseMessage.PARAM_UnitIDs.Count

                ' A pre-assigned tracking ID is used only for the item created in the first unit
                ' of the list.
                If intJ2 = 1 AndAlso sParamPreAssignedTrackingIDApp.Trim <> "" Then
                    sParamPreAssignedTrackingID = sParamPreAssignedTrackingIDApp
                Else
                    ' Otherwise a new tracking ID is generated for the unit, and the previous ID
                    ' is passed back in.
                    Dim nextid = Await cClientNextIDs.NextTrackingID(sParamPreAssignedTrackingID)
                    rv1 = nextid.retval
                    sParamPreAssignedTrackingID = nextid.NextID
                    If Not rv1.IsValid Then
                        m_ResponseMessage.iStatusCode = 999
                        m_ResponseMessage.sStatusMessage = ResourcesOld.TrackingID_ERROR_GeneratingID & " (C38)"
                        Return m_ResponseMessage
                    End If
                End If

                ' Records the first unit's main tracking ID as the response's TrackingIDUsed.
                If intJ2 = 1 Then m_ResponseMessage.TrackingIDUsed = sParamPreAssignedTrackingID
                Dim strConvertBoolToString As String = ""
                ' The LabSmall flag is stored as "Y" or "N" on the main item and on every
                ' component item of this unit.
                If bParamIsLabSmallApp = True Then
                    strConvertBoolToString = "Y"
                Else
                    strConvertBoolToString = "N"
                End If
                Dim res1 As Boolean
                ' The main item stores ShippingQty, the caller's quantity and UOM, the creation
                ' zone, the site, the waste code and this unit's ID. It also stores the waste's DR
                ' code, the LabSmall flag, a blank parent item and the tracked-item container
                ' code.
                res1 = Await TrackingIDs_CreateRecord(sParamPreAssignedTrackingID, ShippingQty, decQtyUOM, decParamRevenuePerUOM, sunitUOM, sManuOrderNumber, sProjectRefApp, sSampleRefApp, "", "", "", 0, sCreationZone,
                                            sHZSite, sWasteCode, m_ResponseMessage.PARAM_UnitIDs.Item(intJ2 - 1).UnitID.ToString, "", 0, 0, 0, 0, 0, "", "", sLotNo, strConvertBoolToString, "",
                                            wasteObject.HZ_DRCode, decParamRevenuePerUOM, sParamBusinessUnit, sParamWIMS_OriginalJobTicketNo, sParamWIMS_CurrentJobTicketNo, "", sParamRouteID, sParamReceiptComment, "", _
                                                        bParamSetWasteDateReceived, PARAM_ContainerCodeOfTrackedItem)

                If Not res1 Then
                    m_ResponseMessage.iStatusCode = 999
                    m_ResponseMessage.sStatusMessage = "HZ5010: Error in TrackingIDs_CreateRecord() (C39)"
                    Return m_ResponseMessage
                End If
                ' The count advances only after the record exists. The waste-generated history
                ' entry that follows is written for each main item and never for component items.
                m_ResponseMessage.PARAM_NoOfTrackedItemsCreated = intJ2

                'P10a.2: Record waste generated (i.e. a NEW TRACKED ITEM was created)
                Await cAuditing.cSystemHistory.RecordWasteGenerated(sParamPreAssignedTrackingID, m_ResponseMessage.PARAM_UnitIDs.Item(intJ2 - 1).UnitID.ToString, sHZSite, ShippingQty, sunitUOM, "")

                'P10a.4: Set Item Compliance Date for tracked item
                If typeOfZone <> cEnums.eTypeOfZone.NotSpecified OrElse CreateWasteItem.storageUnitType?.HZ_IsBulk_YN?.ToUpper = "Y" Then
                    ' Reached when the move zone's type is specified, or when the input unit type
                    ' is flagged bulk ("Y"). A missing unit type or flag yields Nothing through ?.
                    ' and counts as not bulk. The nullable PARAM_ComplianceDate is passed as-is.
                    rv1 = Await cTrackedItem.SetDateTimeCompliance(sParamPreAssignedTrackingID, PARAM_ComplianceDate)
                    If Not rv1.IsValid Then
                        m_ResponseMessage.iStatusCode = 999
                        m_ResponseMessage.sStatusMessage = rv1.Message & " (C39.1)"
                        Return m_ResponseMessage
                    End If
                End If


                'P10c: Set the Haz codes for the Tracked Item - NOT the waste Component tracked items
                ' If PARAM_HazCodes array contains values then the Unit Haz codes will be set for the unit where the tracked item is stored.
                ' If this is Not required, this creation should be undertaken at application level.
                If Not (PARAM_TrackedItem_HazardCodes Is Nothing) Then
                    ' Hazard codes go onto the main tracked item only; the component items written
                    ' below do not receive them.
                    If PARAM_TrackedItem_HazardCodes.Count > 0 Then
                        rv1 = Await cTrackedItem.HazardCodes_SetTrackedItemsHazardCodesFromList(sParamPreAssignedTrackingID, PARAM_TrackedItem_HazardCodes)
                        If Not rv1.IsValid Then
                            m_ResponseMessage.iStatusCode = 999
                            m_ResponseMessage.sStatusMessage = rv1.Message & " (C39.3)"
                            Return m_ResponseMessage
                        End If
                    End If
                End If

                'P10d: Create BOMs for phantom waste code
                If wasteObject.HZ_Phantom = "P" Then
                    ' Declared inside the loop body, so this ID chain restarts from "" for each
                    ' unit.
                    Dim sArrayUnitIDs As String = ""
                    Dim sWasteCodeIntermittent As String
                    Dim sphantomTitemID As String
                    ' Every component item of this unit stores the main item's tracking ID as its
                    ' parent.
                    sphantomTitemID = sParamPreAssignedTrackingID

                    'bulding loop
                    For j = 0 To colBOW.Count - 1
                        ' Each bill-of-waste row becomes one component tracked item in the same
                        ' unit, under its own component waste code.
                        sWasteCodeIntermittent = colBOW.Item(j).HZ_ComponentWaste

                        Dim bQtyPerFixed As Boolean = False

                        ' The quantity counts as fixed only when the flag, trimmed and
                        ' upper-cased, is "Y". An empty value, Nothing or the null character
                        ' leaves it proportional.
                        If colBOW.Item(j).HZ_QtyPerFixed IsNot Nothing AndAlso colBOW.Item(j).HZ_QtyPerFixed <> Nothing AndAlso colBOW.Item(j).HZ_QtyPerFixed <> Chr(0) _
                                              AndAlso colBOW.Item(j).HZ_QtyPerFixed <> Nothing AndAlso colBOW.Item(j).HZ_QtyPerFixed.ToString.ToUpper.Trim = "Y" Then
                            bQtyPerFixed = True
                        End If

                        ' Stays 0 if the row has no per-unit quantity. The component item is then
                        ' still written, with quantity 0 in the caller's UOM.
                        Dim SubComponentQty As Decimal = 0
                        Dim SubComponentQtyUOM As String = sunitUOM

                        If colBOW.Item(j).HZ_QtyPer Is Nothing OrElse colBOW.Item(j).HZ_QtyPer = Nothing Then
                            'Do nothing
                        Else
                            If Not (bQtyPerFixed) Then
                                ' Proportional components scale with the caller's quantity. For
                                ' example, a quantity of 0.25 per unit with 40 in the caller's UOM
                                ' gives 10 in that same UOM.
                                SubComponentQty = CDec(colBOW.Item(j).HZ_QtyPer) * decQtyUOM
                                SubComponentQtyUOM = sunitUOM
                            Else
                                ' A fixed component ignores the caller's quantity. A value of 3
                                ' gives 3, measured in the component's own waste-master UOM, which
                                ' is read next.
                                SubComponentQty = CDec(colBOW.Item(j).HZ_QtyPer)

                                rv1 = cWasteMaster.GetStringField(sWasteCodeIntermittent, cWasteMaster.eWasteMasterField.HZ_UOM, SubComponentQtyUOM)
                                If Not rv1.IsValid Then
                                    m_ResponseMessage.iStatusCode = 999
                                    m_ResponseMessage.sStatusMessage = rv1.Message & " (C39.4)"
                                    Return m_ResponseMessage
                                End If
                            End If
                        End If

                        '2. Get next tracking ID
                        Dim smtSE222B = Await cClientNextIDs.NextTrackingID(sArrayUnitIDs)
                        ' The previous component ID is passed into the next NextTrackingID call,
                        ' so IDs are generated one after another for each component.
                        rv1 = smtSE222B.retval
                        sArrayUnitIDs = smtSE222B.NextID
                        If Not rv1.IsValid Then
                            m_ResponseMessage.iStatusCode = 999
                            m_ResponseMessage.sStatusMessage = ResourcesOld.TrackingID_ERROR_GeneratingID & " (C39.5)"
                            Return m_ResponseMessage
                        End If

                        Dim sWasteIDDrCode As String = ""
                        ' Each component item carries the DR code from its own waste-master
                        ' record, not the parent waste's.
                        rv1 = cWasteMaster.GetStringField(sWasteCodeIntermittent, cWasteMaster.eWasteMasterField.HZ_DRCode, sWasteIDDrCode)
                        If Not rv1.IsValid Then
                            m_ResponseMessage.iStatusCode = 999
                            m_ResponseMessage.sStatusMessage = "Failed to look up DR Code of waste component " & sWasteCodeIntermittent & " " & rv1.Message
                            Return m_ResponseMessage
                        End If

                        ' The component quantity fills both quantity slots without shipping
                        ' conversion. The record also stores the component UOM and waste code,
                        ' this unit and the creation zone, the parent item ID and the component's
                        ' DR code, and the container code is left blank.
                        res1 = Await TrackingIDs_CreateRecord(sArrayUnitIDs, SubComponentQty, SubComponentQty, decParamRevenuePerUOM, SubComponentQtyUOM, sManuOrderNumber, sProjectRefApp, sSampleRefApp, "", "", "", 0, sCreationZone,
                                                    sHZSite, sWasteCodeIntermittent, m_ResponseMessage.PARAM_UnitIDs.Item(intJ2 - 1).UnitID.ToString, "", 0, 0, 0, 0, 0, "", "", sLotNo, strConvertBoolToString, sphantomTitemID,
                                                               sWasteIDDrCode, decParamRevenuePerUOM, sParamBusinessUnit, sParamWIMS_OriginalJobTicketNo, sParamWIMS_CurrentJobTicketNo, "", sParamRouteID, sParamReceiptComment, "", bParamSetWasteDateReceived, "")
                        If Not res1 Then
                            m_ResponseMessage.iStatusCode = 999
                            m_ResponseMessage.sStatusMessage = "HZ5010: Error in TrackingIDs_CreateRecord() (C39.6)"
                            Return m_ResponseMessage
                        End If
                    Next
                End If

                'P10e: Set Storage Unit status to dirty, if a new Tracked Item was created:
                If PARAM_TypeOfTargetUnit = eTypeOfTargetUnit.CreateToExisting Then
                    ' Only existing units are marked dirty and possibly moved; new units were
                    ' already created in the move zone.
                    Dim res2 As Boolean

                    res2 = Await HazMatDLL.SQLs.Update.StorageUnit_Dirty(sHZSite, m_ResponseMessage.PARAM_UnitIDs.Item(intJ2 - 1).UnitID.ToString)
                    If Not res2 Then
                        m_ResponseMessage.iStatusCode = 999
                        m_ResponseMessage.sStatusMessage = "HZ5010: Error attempting to set Storage Unit Status to Dirty (C40)"
                        Return m_ResponseMessage
                    End If

                    'P9b: Move the Storage Unit to the correct zone if it has to go to the target zone. 
                    'There is no point in performing this if a move is not required - it would only generate empty 'movement' history records

                    Dim sUnitZone As String = ""
                    ' Reads the unit's current zone so that the move and its history entry happen
                    ' only when the zone actually changes.
                    rv1 = cUnit.GetStringField(m_ResponseMessage.PARAM_UnitIDs.Item(intJ2 - 1).UnitID.ToString, cUnit.eHZT_Storage_Units.HZ_Zone, sUnitZone, SQLs.eStorageUnits.HZP_Storage_Units)
                    If Not rv1.IsValid Then
                        m_ResponseMessage.iStatusCode = 999
                        m_ResponseMessage.sStatusMessage = "HZ5010: " & My.Resources.ResourcesNew.ERROR_Retrieving_Units_Current_Zone_to_Determine_if_Move_is_Required & " (C40.1)"
                        Return m_ResponseMessage
                    End If

                    ' The comparison ignores case and surrounding spaces, so " z1" and "Z1" count
                    ' as the same zone and no move is made.
                    If sUnitZone.ToUpper.Trim <> sMoveToZone.ToUpper.Trim Then
                        ' Moves the unit to the move zone and storage location, then writes a
                        ' history entry whose text names the unit, the old zone and the new zone.
                        res2 = Await HazMatDLL.SQLs.Update.StorageUnit_Move(m_ResponseMessage.PARAM_UnitIDs.Item(intJ2 - 1).UnitID.ToString, sHZSite, sMoveToZone, sStorageLocationApp, "")
                        If Not res2 Then
                            m_ResponseMessage.iStatusCode = 999
                            m_ResponseMessage.sStatusMessage = "HZ5010: Error attempting to move Storage Unit (C41)"
                            Return m_ResponseMessage
                        End If

                        UnitString = String.Format(My.Resources.ResourcesNew.INFO_Unit_Moved_from_Zone_1_to_Zone_2_as_part_of_Create_Waste_Process, m_ResponseMessage.PARAM_UnitIDs.Item(intJ2 - 1).UnitID.ToString, sUnitZone, sMoveToZone)
                        Await cAuditing.cSystemHistory.RecordStorageUnitMovedBetweenZones(m_ResponseMessage.PARAM_UnitIDs.Item(intJ2 - 1).UnitID.ToString, sHZSite, sUnitZone, sMoveToZone, UnitString)
                    End If

                End If

                'P10g: Perform Unit analysis to determine Unit status and set code.
                Dim sMostHazardousUNNumber As String = ""
                ' These receive the analysis outputs but are not copied onto the response; they
                ' are declared fresh for each unit.
                Dim sMostHazardousWasteCode As String = ""
                Dim iAnalysisStatusCode As Short
                Dim smtReply As HZ5010.ResponseMessage
                Dim eClassificationType As cEnums.eTypeOfClassification

                ' Existing units are analysed under the Current classification and new units under
                ' Proposed.
                If PARAM_TypeOfTargetUnit = eTypeOfTargetUnit.CreateToExisting Then
                    eClassificationType = cEnums.eTypeOfClassification.Current
                Else
                    eClassificationType = cEnums.eTypeOfClassification.Proposed
                End If

                ' Analyses the hazard of this unit as it stands after its tracked items were
                ' written.
                smtReply = Await HZ5014.AnalyseStorageUnitHazard(eClassificationType, m_ResponseMessage.PARAM_UnitIDs.Item(intJ2 - 1).UnitID.ToString, iAnalysisStatusCode, m_ResponseMessage.sStatusMessage, sMostHazardousUNNumber, sMostHazardousWasteCode, cEnums.eIsSourceOrTarget.NotSpecified, Nothing, "")

                ' A failed analysis only replaces the response message. The status is left alone
                ' and the loop continues, so the routine can still end with Success while carrying
                ' the analysis message.
                If smtReply.iStatusCode <> eHZ5010.Success Then
                    m_ResponseMessage.sStatusMessage = smtReply.sStatusMessage
                End If

                'P10h: Do Age Calculation
                rv1 = Await HZ5024.SetAgeForUnit(m_ResponseMessage.PARAM_UnitIDs.Item(intJ2 - 1).UnitID.ToString, sHZSite, sMoveToZone, sStorageLocationApp, sParamPreAssignedTrackingID, False, Nothing)
                If rv1.IsError Then
                    m_ResponseMessage.iStatusCode = 999
                    m_ResponseMessage.sStatusMessage = "HZ5010: Error setting age for Storage Unit (C42)." & vbNewLine & rv1.Message
                    Return m_ResponseMessage
                End If

            Next

            ' Success is set only after every unit has its items, history, analysis and age, and
            ' only then is the caller's status value replaced.
            m_ResponseMessage.iStatusCode = eHZ5010.Success
            Return m_ResponseMessage

        Catch ex As Exception
            ' Any exception inside the Try, including index errors from lists that are too short,
            ' ends here as 999. Whatever units and items were written before it remain in place.
            m_ResponseMessage.iStatusCode = 999
            m_ResponseMessage.sStatusMessage = "Exception within 'HZ5010.CreateWaste()'. Ex = " & ex.Message
            Return m_ResponseMessage
        End Try
    End Function

#End Region

End Class

End Namespace
