''' <summary>
''' Holds the application's fixed values in nested classes: status words, coded values kept as
''' strings, device and network defaults, filter labels, and maximum field lengths. Every member is
''' a Const, so the compiler copies its value into each caller. After changing a value, rebuild
''' every project that uses it, or the old value stays in effect there. Nothing here is checked at
''' run time, so code that writes these values must keep them in line with the stored data.
''' </summary>
Public Class cConstants

    Public Const APPNAME As String = "HazMat T&T"
    ''' <summary>
    ''' scAPPOK, scAPPERROR and scAPPINVALID are plain strings, so comparing them is case-sensitive
    ''' unless the caller uppercases first or uses Option Compare Text.
    ''' </summary>
    Public Const scAPPOK As String = "OK"
    Public Const scAPPERROR As String = "ERROR"
    Public Const scAPPINVALID As String = "INVALID"

    ''' <summary>
    ''' Age methods are the strings 0 to 2, not numbers, so compare them as text, for example
    ''' AgeMethods.ITEM = "1".
    ''' </summary>
    Public Class AgeMethods
        Public Const UNIT As String = "0"
        Public Const ITEM As String = "1"
        Public Const COMPLIANCEDATE As String = "2"
    End Class

    Public Class Scales
        ''' <summary>
        ''' Scale defaults are a timeout of 99, a strip start and end of 0, and 2 identical reads.
        ''' No unit is fixed here, so a new value must follow whatever the reading code expects.
        ''' </summary>
        Public Const DEFAULTTIMEOUT As Integer = 99
        Public Const DEFAULTSTRIPSTART As Integer = 0
        Public Const DEFAULTSTRIPEND As Integer = 0
        Public Const DEFAULTIDENTICALREADS As Integer = 2
    End Class

    Public Class Printers
        Public Class ComPorts
            ''' <summary>
            ''' The Bluetooth port marker is the text BT, so a port value must be compared as text
            ''' before any attempt to read it as a number.
            ''' </summary>
            Public Const BLUETOOTH As String = "BT"
        End Class
    End Class

    Public Class Codes

        Public Class ActivityCodes
            ''' <summary>
            ''' Activity codes are numeric strings: 1 to 13 for waste and storage events, and 100 to
            ''' 103 for user sign-on events. As strings they sort as text, so 10 comes before 2 and
            ''' 100 before 11. Convert them to numbers before sorting or range checks.
            ''' </summary>
            Public Const WASTE_GENERATED As String = "1"
            Public Const TRACKED_ITEM_MOVED_BETWEEN_STORAGE_UNITS As String = "2"
            Public Const STORAGE_UNIT_MOVED_BETWEEN_ZONES As String = "3"
            Public Const STORAGE_UNITS_COMBINED As String = "4"
            Public Const WASTE_SHIPPED As String = "5"
            Public Const WASTE_GENERATED_FROM_ERP_SYSTEM As String = "6"
            Public Const ATTEMPTED_USE_OF_DIRTY_STORAGE_UNIT As String = "7"
            Public Const INCOMPATIBLE_COMBINATION_ATTEMPTED As String = "8"
            Public Const TRACKED_WASTE_ITEM_SPLIT As String = "9"
            Public Const RECEIVE_INTERSITE_TRANSIT_SHIPMENT As String = "10"
            Public Const STORAGE_UNIT_RECEIVED As String = "11"
            Public Const STORAGE_UNIT_RECEIPT_CANCELLED As String = "12"
            Public Const PROCESSING As String = "13"

            ''' <summary>
            ''' User events start at 100, so any new waste activity code placed above 99 would fall
            ''' among them.
            ''' </summary>
            Public Const USER_LOGON_ON_TO_HAZMAT As String = "100"
            Public Const USER_LOGOFF_FROM_HAZMAT As String = "101"
            Public Const USER_ACCESS_DENIED_INVALID_HAZMAT_USER As String = "102"
            Public Const USER_ACCESS_DENIED_INVALID_PASSWORD As String = "103"

        End Class

        Public Class PrinterStatus
            ''' <summary>
            ''' Printer status codes are not in numeric order, and QUEUED is 99. All nine values are
            ''' distinct, so each status maps back to one name. Like the activity codes, they are
            ''' strings and must be compared as text.
            ''' </summary>
            Public Const QUEUED As String = "99"
            Public Const ERRORSTATE As String = "2"
            Public Const DISABLED As String = "10"
            Public Const STOPPED As String = "15"
            Public Const PRINTED As String = "3"
            Public Const IDLE As String = "11"
            Public Const PAUSED As String = "13"
            Public Const CANCELLED As String = "4"
            Public Const STOPPING As String = "14"
        End Class

        Public Class LabelTypes

            ''' <summary>
            ''' Two separate label code sets live here: INT and EXT, and the type codes 1 to 6. A
            ''' value from one set never equals a value from the other, so check which set a stored
            ''' field uses before comparing.
            ''' </summary>
            Public Const INTERNAL_TRACKING_LABEL As String = "INT"
            Public Const EXTERNAL_SHIPPER_LABEL As String = "EXT"

            Public Const INTERNAL_LABEL As String = "1"
            Public Const UN_PLACARD As String = "2"
            Public Const IDENTIFICATION As String = "3"
            Public Const PRE_PRINTED As String = "4"
            Public Const SQL_FREE_FORMAT As String = "5"
            Public Const PRE_WASTE As String = "6"
        End Class

        Public Class ZoneActiveStatus
            ''' <summary>
            ''' Active is the string 1 and inactive the string 0, so a status read as an integer
            ''' must be converted before it is compared.
            ''' </summary>
            Public Const ACTIVE As String = "1"
            Public Const INACTIVE As String = "0"
        End Class

        Public Class ZoneComplianceStatus
            ''' <summary>
            ''' Compliance flags are Y and N, and comparing them is case-sensitive unless the caller
            ''' uses Option Compare Text.
            ''' </summary>
            Public Const ISCOMPLIANCE As String = "Y"
            Public Const NOTCOMPLIANCE As String = "N"
        End Class

        Public Class ShipmentTypes
            ''' <summary>
            ''' DISPOSAL is D in both ShipmentTypes and DRCodeTypes, so a bare D is ambiguous. The
            ''' field it was read from decides which meaning applies.
            ''' </summary>
            Public Const DISPOSAL As String = "D"
            Public Const INTERSITE As String = "T"
        End Class

        Public Class DRCodeTypes
            Public Const DISPOSAL As String = "D"
            Public Const RECOVERY As String = "R"
        End Class
    End Class

    Public Class Separators
        ''' <summary>
        ''' PARAMSEP is a Char, not a String, so it passes straight to String.Split; for example,
        ''' "A:B".Split(PARAMSEP) gives A and B.
        ''' </summary>
        Public Const PARAMSEP As Char = ":"c
    End Class

    Public Class Defaults
        ''' <summary>
        ''' DEFAULTDAYS is a Decimal, so Date.AddDays, which takes a Double, needs CDbl(DEFAULTDAYS)
        ''' = 60.0.
        ''' </summary>
        Public Const DEFAULTDAYS As Decimal = 60D
    End Class

    Public Class Network
        Public Class WebService
            ''' <summary>
            ''' The timeout is 20000 milliseconds, which is 20 seconds.
            ''' </summary>
            Public Const READWRITETIMEOUTMS As Integer = 20000
        End Class
    End Class

    Public Class Strings
        ''' <summary>
        ''' ALLSITES, ALLDEPTS and ALLZONES share the text All, so a selected value cannot show
        ''' which list it came from. A real site, department or zone named All would look the same
        ''' as this choice. ALLWASTES and ALLDRCODES have different text.
        ''' </summary>
        Public Const ALLSITES As String = "All"
        Public Const ALLDEPTS As String = "All"
        Public Const ALLZONES As String = "All"
        Public Const ALLWASTES As String = "All Wastes"
        Public Const ALLDRCODES As String = "All DR Codes"
    End Class

    Public Class MaxLengths
        ''' <summary>
        ''' HZ_8 to HZ_2048 are general powers of two, and the named entries below are limits for
        ''' single fields. For example, HZ_InstallationCode is 6, so a 7-character installation code
        ''' is over the limit.
        ''' </summary>
        Public Const HZ_1024 As Integer = 1024
        Public Const HZ_128 As Integer = 128
        Public Const HZ_16 As Integer = 16
        Public Const HZ_2048 As Integer = 2048
        Public Const HZ_256 As Integer = 256
        Public Const HZ_32 As Integer = 32
        Public Const HZ_512 As Integer = 512
        Public Const HZ_64 As Integer = 64
        Public Const HZ_8 As Integer = 8

        Public Const HZ_AccountNo As Integer = 10
        Public Const HZ_ActivityCode As Integer = 10
        Public Const HZ_ActivityType As Integer = 2
        Public Const HZ_AlertGroup As Integer = 30
        Public Const HZ_API As Integer = 50
        Public Const HZ_Applicable As Integer = 3
        Public Const HZ_AssetTag As Integer = 15
        Public Const HZ_AttributeType As Integer = 15
        Public Const HZ_AuditPlan As Integer = 10
        Public Const HZ_BusinessCard As Integer = 35
        Public Const HZ_Calc As Integer = 256
        Public Const HZ_CalcName As Integer = 10
        Public Const HZ_Cas As Integer = 15
        Public Const HZ_Client As Integer = 100
        Public Const HZ_Color As Integer = 30
        ''' <summary>
        ''' At 8000, HZ_Comment is the largest positive limit here.
        ''' </summary>
        Public Const HZ_Comment As Integer = 8000
        Public Const HZ_CompatibilityGroup As Integer = 10
        Public Const HZ_Crslt As Integer = 10
        Public Const HZ_Ctag As Integer = 10
        Public Const HZ_DataBase As Integer = 30
        Public Const HZ_DataID As Integer = 3
        Public Const HZ_DataIDType As Integer = 15
        Public Const HZ_Dept As Integer = 10
        Public Const HZ_Description As Integer = 40
        Public Const HZ_DeviceName As Integer = 50
        Public Const HZ_DocID As Integer = 10
        Public Const HZ_DocList As Integer = 10
        Public Const HZ_Document As Integer = 200
        Public Const HZ_DRCode As Integer = 4
        Public Const HZ_eMail As Integer = 50
        Public Const HZ_EMailFormat As Integer = 15
        Public Const HZ_EmployeeNo As Integer = 10
        Public Const HZ_EventCode As Integer = 10
        Public Const HZ_EWCCode As Integer = 7
        Public Const HZ_EWCDescription As Integer = 150
        Public Const HZ_Fips As Integer = 5
        ''' <summary>
        ''' HZ_FormatDesignText, HZ_Image, HZ_Logo, HZ_Result and HZ_TechnicalDescription are -1
        ''' rather than a count. A check such as Len(s) &gt; max would reject every non-empty value,
        ''' so length checks must skip these five.
        ''' </summary>
        Public Const HZ_FormatDesignText As Integer = -1
        Public Const HZ_FormatName As Integer = 30
        Public Const HZ_GeneratedBy As Integer = 128
        Public Const HZ_HazardClass As Integer = 4
        Public Const HZ_HCode As Integer = 4
        Public Const HZ_HCodeArray As Integer = 30
        Public Const HZ_HistoryType As Integer = 10
        ''' <summary>
        ''' HZ_HugeDescription and HZ_MassiveDescription hold the same numbers as HZ_1024 and
        ''' HZ_2048 but are separate constants, so changing one does not change the other.
        ''' </summary>
        Public Const HZ_HugeDescription As Integer = 1024
        Public Const HZ_ID As Integer = 10
        Public Const HZ_IEWasteTag As Integer = 2
        Public Const HZ_Image As Integer = -1
        Public Const HZ_ImageType As Integer = 10
        Public Const HZ_InstallationCode As Integer = 6
        Public Const HZ_InstallationName As Integer = 50
        Public Const HZ_JobNum As Integer = 7
        Public Const HZ_LabelType As Integer = 10
        Public Const HZ_LabSmallCode As Integer = 10
        Public Const HZ_LDRCertification As Integer = 5
        Public Const HZ_License As Integer = 50
        Public Const HZ_LicensedCode As Integer = 10
        Public Const HZ_Link As Integer = 150
        Public Const HZ_LinkName As Integer = 50
        Public Const HZ_Location As Integer = 25
        Public Const HZ_Logo As Integer = -1
        Public Const HZ_LongDescription As Integer = 120
        Public Const HZ_LotNumber As Integer = 20
        Public Const HZ_ManifestNo As Integer = 12
        Public Const HZ_ManifestPageLineNo As Integer = 5
        Public Const HZ_ManifestUnitTypeCode As Integer = 2
        Public Const HZ_Manufacturer As Integer = 40
        Public Const HZ_MassiveDescription As Integer = 2048
        Public Const HZ_MenuDisplayName As Integer = 20
        Public Const HZ_MenuName As Integer = 20
        Public Const HZ_Message As Integer = 512
        Public Const HZ_Module As Integer = 10
        Public Const HZ_NetworkAddress As Integer = 20
        Public Const HZ_ObjectDefinition As Integer = 10
        Public Const HZ_ObjectDefinitionGroup As Integer = 10
        Public Const HZ_ObjectLevelName As Integer = 15
        Public Const HZ_ObjectStatus As Integer = 6
        Public Const HZ_ObjectType As Integer = 30
        Public Const HZ_Order As Integer = 15
        Public Const HZ_Password As Integer = 50
        Public Const HZ_Path As Integer = 256
        Public Const HZ_PreDefinedName As Integer = 10
        Public Const HZ_PreWasteApplication As Integer = 15
        Public Const HZ_PreWasteRef As Integer = 20
        Public Const HZ_Printer As Integer = 20
        Public Const HZ_PrinterLanguage As Integer = 10
        Public Const HZ_PrinterName As Integer = 15
        Public Const HZ_PrintJobID As Integer = 7
        Public Const HZ_PrintQRowID As Integer = 35
        Public Const HZ_Procedure As Integer = 100
        Public Const HZ_ProcessingActivity As Integer = 25
        Public Const HZ_Product As Integer = 15
        Public Const HZ_Program As Integer = 50
        Public Const HZ_Project As Integer = 15
        Public Const HZ_Reason As Integer = 512
        Public Const HZ_ReasonCode As Integer = 10
        Public Const HZ_Reference As Integer = 10
        Public Const HZ_RegistrationType As Integer = 50
        Public Const HZ_RegNumber As Integer = 20
        Public Const HZ_ReportingBasis As Integer = 5
        Public Const HZ_Result As Integer = -1
        Public Const HZ_RevLevel As Integer = 10
        Public Const HZ_Route As Integer = 10
        Public Const HZ_Rowid As Integer = 36
        Public Const HZ_Sample As Integer = 15
        Public Const HZ_Scales As Integer = 15
        Public Const HZ_SealNumber As Integer = 20
        Public Const HZ_Serial As Integer = 30
        Public Const HZ_ShippingID As Integer = 15
        Public Const HZ_ShippingTemplate As Integer = 10
        Public Const HZ_Site As Integer = 10
        Public Const HZ_Size As Integer = 10
        Public Const HZ_SpecialInstructions As Integer = 360
        Public Const HZ_StateCode As Integer = 2
        Public Const HZ_StateDisposalPlanNo As Integer = 15
        Public Const HZ_StateWasteStream As Integer = 10
        Public Const HZ_Status As Integer = 2
        Public Const HZ_StepName As Integer = 15
        Public Const HZ_SystemName As Integer = 40
        Public Const HZ_TechnicalDescription As Integer = -1
        Public Const HZ_Technology As Integer = 50
        Public Const HZ_TFN As Integer = 10
        Public Const HZ_TrackingID As Integer = 15
        Public Const HZ_TrackingIDLong As Integer = 30
        Public Const HZ_Trailer As Integer = 25
        Public Const HZ_Type As Integer = 10
        Public Const HZ_Unit As Integer = 15
        Public Const HZ_UnitFire As Integer = 10
        Public Const HZ_UnitStatus As Integer = 10
        Public Const HZ_UnitType As Integer = 10
        Public Const HZ_UNNumber As Integer = 10
        Public Const HZ_UNNumberArray As Integer = 110
        Public Const HZ_UOM As Integer = 10
        Public Const HZ_USDOTDescription As Integer = 140
        Public Const HZ_UsEpaFormCode As Integer = 4
        Public Const HZ_UsEpaSourceCode As Integer = 4
        Public Const HZ_USEPAWasteCode As Integer = 8
        Public Const HZ_User As Integer = 50
        Public Const HZ_UserFullName As Integer = 30
        Public Const HZ_VehiclePlate As Integer = 15
        Public Const HZ_Version As Integer = 20
        Public Const HZ_WasherType As Integer = 10
        Public Const HZ_Waste As Integer = 15
        Public Const HZ_WasteCodeDescription As Integer = 128
        Public Const HZ_WasteCodeSubCategory As Integer = 5
        Public Const HZ_WasteProfile As Integer = 20
        Public Const HZ_WasteType As Integer = 10
        Public Const HZ_WasteWater As Integer = 2
        Public Const HZ_WebAddress As Integer = 250
        Public Const HZ_YCode As Integer = 3
        Public Const HZ_Zone As Integer = 15
        Public Const HZ_ZoneType As Integer = 10
    End Class

End Class
