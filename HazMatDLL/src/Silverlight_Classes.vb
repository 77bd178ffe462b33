''' <summary>
''' Declares data-transfer classes built only from auto-properties, plus FENDELIOModelClass, whose
''' members are all Shared. The instance classes hold values and nothing more, so pairs such as
''' MinWeight and MaxWeight or StripStart and StripEnd are stored without any ordering or range
''' check. The Shared members hold a single copy per application domain, so every caller reads
''' whatever was assigned last, and values left from earlier work stay until they are overwritten.
''' </summary>
Public Class HZT_StorageUnitsToProcess
    Property HZ_Site As String
    Property HZ_Zone As String
    Property HZ_Unit As String
    Property HZ_UnitStatus As String
    Property HZ_UnitStatusDescription As String
End Class

''' <summary>
''' NotInheritable with only Shared properties, so it is used through the class name; creating an
''' instance gives no separate copy of these values.
''' </summary>
Public NotInheritable Class FENDELIOModelClass
    Public Shared Property InstallationCode2 As String
    Public Shared Property UserDatabase As String
    Public Shared Property UserDataBaseConnectionString As String
    Public Shared Property Up_User_name As String
    Public Shared Property Up_User_pass As String
    Public Shared Property currentUserConnectionString As String
    Public Shared Property currentCommonConnectionString As String
    ''' <summary>
    ''' The Guid and its string form are independent properties; assigning one leaves the other
    ''' unchanged.
    ''' </summary>
    Public Shared Property RequestCorrelationID As Guid
    Public Shared Property RequestCorrelationIDString As String

    'Log
    Public Shared Property LogMethod As String
    Public Shared Property LogController As String
    Public Shared Property LogDeviceName As String
    Public Shared Property LogDeviceID As String
    Public Shared Property LogBody As String

    Public Shared Property InstallationCode As String
    Public Shared Property DeviceName As String
    Public Shared Property DeviceFieldNameValue As String
    Public Shared Property DeviceFieldName As String

    Public Shared Property SysSeq As String
    Public Shared Property sColumnName As String
    Public Shared Property sColumnValue As String
    ''' <summary>
    ''' Typed holders beside sColumnValue; they are not synchronized with it, and the nullable ones
    ''' stay Nothing until set.
    ''' </summary>
    Public Shared Property nColumnValue As Decimal?
    Public Shared Property dColumnValue As Date?
    Public Shared Property sSQL As String
    Public Shared Property HZ_ProcessingDescription As String
    Public Shared Property sRowsAffected As String
    Public Shared Property iSQLCommandLength As Int32?
    Public Shared Property sTempSQL As String

    Public Shared Property id As String
    Public Shared Property ControllerMethod As String
    ''' <summary>
    ''' Plain Integer, so it starts at 0 rather than Nothing and cannot signal unset; it is separate
    ''' from the String sRowsAffected.
    ''' </summary>
    Public Shared Property dRowsAffected As Integer
    Public Shared Property sClientMessageText As String
    Public Shared Property iClientMessageType As Int32?

    Public Shared Property sMsgBoxMessage As String
    Public Shared Property iStyle As Int32?
    Public Shared Property sScreenHeader As String

End Class

''' <summary>
''' Style and RetVal are nullable, so Nothing can be told apart from a returned 0.
''' </summary>
Public Class FENDELIOMsg_Box
    Property Message As String
    Property Style As Int32?
    Property ScreenHeader As String
    Property RetVal As Int32?
    Property RetMessage As String
End Class

Public Class ArrayPrinters
    Property Printer As String
End Class

''' <summary>
''' Same shape as ArrayPrinters but a distinct type, so one cannot be passed where the other is
''' expected without copying.
''' </summary>
Public Class Printers
    Property Printer As String
End Class

Public Class Scale
    Property Scales As String
    Property Desc As String
    Property MaxWeight As Decimal?
    Property MinWeight As Decimal?
    Property CommPort As String
    ''' <summary>
    ''' Serial settings are kept as strings and are not parsed or checked here.
    ''' </summary>
    Property Baud As String
    Property DataBits As String
    Property Parity As String
    Property StopBits As String
    Property Client As String
    Property UOM As String
    Property Solicit As String
    Property TxEOM As String
    Property RxEOM As String
    Property Timeout As Int32?
    Property StabilityCheck As String
    Property StabilityCheckRev As String
    Property StripStart As Int32?
    Property StripEnd As Int32?
    Property StripDecimals As String
    Property StripPoint As String
    Property MacAddress As String
    Property IdenticalReads As Int32?
    Property TransmitType As Int32?
End Class

Public Class ArrayUnitIDs
    Property UnitID As String
End Class

Public Class StorageUnit

    Property Unit As String
    Property Site As String
    Property Zone As String
    Property UnitType As String
    Property Tare As Decimal?
    Property TareUOM As String
    Property CleaningNeeded As String
    Property Clean As String
    Property Location As String
    Property TopHazard As String
    Property LastWaste As String
    Property ClientMessageText As String
    Property ClientMessageType As String
End Class

Public Class Units_Batch
    Property StorageUnit As String
End Class

''' <summary>
''' Same shape as Units_Batch, yet a separate type.
''' </summary>
Public Class Units_Zone
    Property StorageUnit As String
End Class

Public Class UOM
    Property UOM As String
    Property UOMDescription As String
    Property UOMType As String
    Property UOMTypeDescription As String
End Class

Public Class User_Details

    Property User As String
    Property InstallationCode As String
    Property InitialMenu As String
    Property InitialHazMenu As String
    Property InitialInsMenu As String
    Property FullName As String
    Property EmailAddress As String
    Property Enabled As String
    Property UserDatabase As String
    Property Site As String
    Property Zone As String
    Property WebAllowed As String
    Property MobileAllowed As String
    Property ClientAllowed As String
    ''' <summary>
    ''' Int16? holds -32768 to 32767 or Nothing.
    ''' </summary>
    Property AuthorityLevel As Int16?
    Property PasswordFixed As String
    Property Employee As String
    Property BusinessCard As String
    Property Roles As String
    Property Language As String

End Class

Public Class User_Menus
    Property MenuName As String
    Property AppDisplayName As String
    Property AppletName As String
    ''' <summary>
    ''' Nullable Int16 like AuthorityLevel; this class enforces no ordering among menu entries.
    ''' </summary>
    Property AppletSeq As Int16?

End Class

Public Class WasteQuantity
    Property WasteQuantity As Decimal?
End Class

Public Class Wastes_Site_Zone
    Property Waste As String
    Property WasteDesc As String
    Property IsHazardous As String
    Property IsUniversal As String
    Property NonRCRA As String
    Property ZoneWaste As String
    Property SiteWaste As String
End Class

Public Class Zone_Location

    Property Zone As String
    Property Zone_Desc As String
    Property Location As String
    Property Location_Desc As String
End Class
