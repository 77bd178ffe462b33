Option Compare Text

#Region " SETUP "

Imports HazMatDLL.SQLs
Imports HazMat.DataObjects
Imports System.Text.RegularExpressions
Imports System.Linq
Imports HazMat.Utils

#End Region

Partial Public Class cUnit


#Region " DECLARATIONS "

#Region " PUBLIC ENUMERATIONS "

#End Region

#Region " PRIVATE ENUMERATIONS "

#End Region

#Region " PUBLIC STRUCTURES "

#End Region

#End Region

#Region " METHODS "

#Region " PUBLIC METHODS "

    ''' <summary>
    ''' Returns a Container Object for the specified Container ID
    ''' </summary>
    ''' <param name="ContainerID"></param>
    ''' <returns>Tuple(Of cRetVal, HZP_Storage_Units)</returns>
    ''' <remarks></remarks>
    Public Shared Async Function GetContainerObject(ContainerID As String) As Task(Of Tuple(Of cRetval, HZP_Storage_Units))

        Dim r As cRetval = Nothing
        Dim ObjContainer As HZP_Storage_Units = Nothing

        Try

            ' A blank ID is reported as Error, not Invalid, so callers can tell bad input from an
            ' unknown container.
            If String.IsNullOrWhiteSpace(ContainerID) Then
                msg = "Cannot retrieve the [Container Object] as no Container ID value has been specified."
                r = New cRetval(eRetval.Error, msg)
                Return New Tuple(Of cRetval, HZP_Storage_Units)(r, Nothing)
            End If

            ' Both flags are False; when several records match, only the first is returned.
            Dim list = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, ContainerID, False)
            ObjContainer = list.FirstOrDefault()

            ' An unknown ID is Invalid with a Nothing container. Callers must check the result
            ' before using the container.
            If IsNothing(ObjContainer) Then
                msg = String.Format("No Container was found for the Container ID ({0}).", ContainerID)
                r = New cRetval(eRetval.Invalid, msg)
                Return New Tuple(Of cRetval, HZP_Storage_Units)(r, Nothing)
            End If

            r = New cRetval(eRetval.Valid)
            Return New Tuple(Of cRetval, HZP_Storage_Units)(r, ObjContainer)


        Catch ex As Exception

            ' Exceptions are returned as Error results and never rethrown.
            msg = "Exception within [cUnit.GetContainerObject()]. Ex = " & ex.Message
            r = New cRetval(eRetval.Error, msg)
            Return New Tuple(Of cRetval, HZP_Storage_Units)(r, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' Checks to see if the Container(ContainerID) exists in Unit History Table
    ''' </summary>
    ''' <param name="Unit">
    ''' Container ID for the Container
    ''' </param>
    ''' <returns>cRetVal</returns>
    ''' <remarks></remarks>
    Public Shared Async Function ExistsInHistoryAsync(Unit As String) As Task(Of cRetval)
        ' Unlike GetContainerObject, this method does not catch exceptions from the store, so they
        ' reach the caller.
        Dim list = Await storeManager.StorageUnitHistoryStore.GetStorageUnitHistoryForUnit(Unit)
        ' Valid means the unit has history and Invalid means it has none. A Valid result is not a
        ' pass/fail for the unit itself.
        If list.Count <= 0 Then
            Return New cRetval(eRetval.Invalid, Unit & " does not exist in Unit History.")
        Else
            Return New cRetval(eRetval.Valid, Unit & " already exists in Unit Hisory.")
        End If

    End Function

    ''' <summary>
    ''' Checks a Container to see if it has certain attributes
    ''' </summary>
    ''' <param name="Unit">
    ''' The ID of the Container.
    ''' </param>
    ''' <param name="WhereSite">
    ''' The Site for the Container to be in.
    ''' </param>
    ''' <param name="WhereZone">
    ''' The Zone for the Container to be in.
    ''' </param>
    ''' <param name="WhereShipStatus">
    ''' Options:
    ''' ANY - Current Status of the Container can be any status
    ''' NOTINSHIPMENT - Is not assigned to Shipping ID
    ''' UNSHIPPED - Has not been shipped
    ''' SHIPPED - Has been shipped
    ''' </param>
    ''' <param name="WhereFillStatus">
    ''' Options:
    ''' ANY - The Container's Fill Status will not be considered
    ''' EMPTY - The Container must be Empty
    ''' NOTEMPTY - The Container must not be Empty
    ''' </param>
    ''' <param name="WhereQuanStatus">
    ''' ANY - The Container does not need to be Quantified or Unquantified
    ''' UNQUANTIFIED - The Container must have NO ACTIVE moves
    ''' QUANTIFIED - The Container must have AT LEAST ONE ACTIVE move
    ''' </param>
    ''' <param name="WhereInShipment">
    ''' The Shipping ID that the Container must be assigned to.
    ''' </param>
    ''' <param name="WhereAllIsClassified">
    ''' Once set to true the procedure will look for each of the storage units components and contents
    ''' (Currently only contents are components) and check the storage units contents to see if they are classified.
    ''' Components that exist in a storage unit that are not classified will only be considered invalid if they
    ''' have a current size and they are not considered nested storage units or isolated waste. If any content does
    ''' not meet these requirements the Storage Unit will be invalid.
    ''' </param>
    ''' <param name="UnitUnexpectedZone">
    ''' This parameter tells if the Container's current zone is not what is expected. 
    ''' The Container's current zone would be passed in this paramter, if passed. If the zones do not match 
    ''' the current zone of the Container will be returned. If there is not error then a null value is returned.
    ''' </param>
    ''' <param name="WhereUnitType">
    ''' The Container Type that determines the Container Size of thee Container passed in for the unit parameter. 
    ''' If this parameter is null or not passed in, the Container Size will not be considered.
    ''' </param>
    ''' <param name="CheckOnline"></param>
    ''' <param name="CheckAllSites"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Async Function ExistsAsync(ByVal Unit As String, _
                                           Optional ByVal WhereSite As String = Nothing, _
                                           Optional ByVal WhereZone As String = Nothing, _
                                           Optional ByVal WhereShipStatus As cEnums.eShipStatus = cEnums.eShipStatus.Unshipped, _
                                           Optional ByVal WhereFillStatus As cEnums.eFillStatus = cEnums.eFillStatus.Any, _
                                           Optional ByVal WhereQuanStatus As cEnums.eQuanStatus = cEnums.eQuanStatus.Any, _
                                           Optional ByVal WhereInShipment As String = Nothing, _
                                           Optional ByVal WhereAllIsClassified As Boolean = False, _
                                           Optional ByVal UnitUnexpectedZone As String = Nothing, _
                                           Optional ByVal WhereUnitType As String = Nothing, _
                                           Optional CheckOnline As Boolean = False, _
                                           Optional ByVal CheckAllSites As Boolean = False) As Task(Of cRetval)

        Dim strNotClassified As String = ""


        UnitUnexpectedZone = Nothing

        Dim FieldList As New UnitFieldList
        FieldList.AddRange({eHZT_Storage_Units.HZ_Site, eHZT_Storage_Units.HZ_Zone, eHZT_Storage_Units.HZ_ShippingID, eHZT_Storage_Units.HZ_DateTimeShipped, eHZT_Storage_Units.HZ_UnitType})

        Dim listResult = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(CheckOnline, Unit, CheckAllSites)
        ' Only the first record returned for the unit is checked. CheckOnline and CheckAllSites
        ' only change which records the store searches.
        Dim dtr = listResult.FirstOrDefault()

        If dtr Is Nothing Then
            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Not_Valid_Storage_Unit, Unit))
        End If

        '*******************************************************************************
        ' Check Shipment Data
        '*******************************************************************************
        Select Case WhereShipStatus
            Case cEnums.eShipStatus.NotInShipment

                ' VB treats a Nothing string as equal to "", so a unit with no shipping ID passes
                ' this check.
                If dtr.HZ_Shippingid <> "" Then

                    'Storage Unit exists within a shipment...Is the shipment valid?
                    mRetVal.r = cShipments.GetStringField(dtr.HZ_Shippingid, cShipments.eHZP_ShippingIDs.HZ_ShippingDescription, strNotClassified)
                    If Not mRetVal.r.IsValid() Then Return mRetVal.r

                    'Storage Unit exists within a shipment, raise an error
                    Return New cRetval(eRetval.Invalid, String.Format("Storage Unit {0} is assigned to Shipment {1} ({2}).", Unit, dtr.HZ_Shippingid, strNotClassified)).PrefixWith("Invalid Storage Unit.")

                End If
            ' Unshipped is the default, so callers that pass no ship status reject units that have
            ' already shipped. Any matches no case and skips the check.
            Case cEnums.eShipStatus.Unshipped

                If dtr.HZ_DateTimeShipped IsNot Nothing Then Return New cRetval(eRetval.Invalid, "Storage Unit " & Unit & " has been shipped.")

            Case cEnums.eShipStatus.Shipped

                If dtr.HZ_DateTimeShipped Is Nothing Then Return New cRetval(eRetval.Invalid, "Storage Unit " & Unit & " has not been shipped.")

        End Select


        '*******************************************************************************
        ' Check Fill Status
        '*******************************************************************************
        Select Case WhereFillStatus
            Case cEnums.eFillStatus.Empty

                mRetVal.r = IsEmpty(Unit)
                ' Error and Invalid results stop here. A Valid result lets the remaining checks
                ' run.
                If mRetVal.r.IsError Then Return mRetVal.r
                If mRetVal.r.IsInvalid Then Return mRetVal.r.PrefixWith(My.Resources.ResourcesNew.INFO_Invalid_Storage_Unit)

            Case cEnums.eFillStatus.NotEmpty

                mRetVal.r = IsEmpty(Unit)
                If mRetVal.r.IsError Then Return mRetVal.r
                ' NotEmpty inverts IsEmpty. A Valid result (the unit is empty) becomes Invalid
                ' with the same message, and errors pass through unchanged.
                If mRetVal.r.IsValid Then Return New cRetval(eRetval.Invalid, mRetVal.r.Message).PrefixWith(My.Resources.ResourcesNew.INFO_Invalid_Storage_Unit)

        End Select

        '*******************************************************************************
        ' Check Quantitative Status
        '*******************************************************************************
        If WhereQuanStatus <> cEnums.eQuanStatus.Any Then

            ' Tells the quantified check whether NotEmpty was also requested.
            mRetVal.r = IsQuantifiedStatus(Unit, WhereQuanStatus, WhereFillStatus = cEnums.eFillStatus.NotEmpty)
            If Not mRetVal.r.IsValid Then Return mRetVal.r.PrefixWith(My.Resources.ResourcesNew.INFO_Invalid_Storage_Unit)

        End If

        '*******************************************************************************
        ' Check Classification Status
        '*******************************************************************************
        If WhereAllIsClassified Then

            mRetVal.r = IsClassified(Unit)
            ' Classification failures carry their own prefix, not the resource prefix used by the
            ' fill and quantity checks.
            If Not mRetVal.r.IsValid Then Return mRetVal.r.PrefixWith("Invalid Unit.")

        End If

        If Not String.IsNullOrEmpty(WhereInShipment) Then

            ' Both sides are trimmed, and Option Compare Text makes the comparison
            ' case-insensitive. For example, " ABC1 " matches "abc1".
            If String.IsNullOrWhiteSpace(dtr.HZ_Shippingid) OrElse dtr.HZ_Shippingid.Trim() <> WhereInShipment.Trim() Then Return New cRetval(eRetval.Invalid, "Storage Unit " & Unit & " is not part of shipment " & WhereInShipment & ".")

        End If

        ' Only the requested site is trimmed. The stored site is compared as stored,
        ' case-insensitively.
        If (Not String.IsNullOrEmpty(WhereSite) AndAlso (dtr.HZ_Site <> WhereSite.Trim())) Then

            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.INFO_Storage_Unit_is_not_in_Site_1_it_is_in_Site_2, Unit, WhereSite, dtr.HZ_Site))

        End If

        If (Not String.IsNullOrEmpty(WhereZone) AndAlso (dtr.HZ_Zone <> WhereZone.Trim())) Then
            ' Checks run in a fixed order: ship status, fill, quantification, classification,
            ' shipment, site, zone, type. The first failure is returned, so a unit failing several
            ' checks reports only the earliest.
            UnitUnexpectedZone = dtr.HZ_Zone
            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.INFO_Storage_Unit_is_not_in_Zone_1_it_is_in_Zone_2, Unit, WhereZone, dtr.HZ_Zone))
        End If

        ' Both unit types are trimmed before comparison. An empty or Nothing WhereUnitType skips
        ' the check.
        If (Not String.IsNullOrEmpty(WhereUnitType) AndAlso (dtr.HZ_UnitType.Trim() <> WhereUnitType.Trim())) Then

            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.INFO_Unit_Type_of_Storage_Unit_is_not_1_it_is_2, Unit, WhereUnitType, dtr.HZ_UnitType))

        End If


        ' Valid only when every requested check has passed.
        Return New cRetval(eRetval.Valid)

    End Function

    'Retrieves the Format to be used based on the intent and type of format
    Public Shared Async Function GetFormat(PARAM_TypeOfClassification As cEnums.eTypeOfClassification, _
                                     Unit As String, _
                                     IOrE As cEnums.eIntExt, _
                                     LabelFormat As String, _
                                     Optional PARAM_UnitIsSourceOrTarget As cEnums.eIsSourceOrTarget = cEnums.eIsSourceOrTarget.NotSpecified, _
                                     Optional AdditionalSpecificWasteCode As String = Nothing) As Task(Of HazMatDLL.SubRoutines.HZ5010.ResponseMessage)
        Dim ResponseMessage As New SubRoutines.HZ5010.ResponseMessage
        ' Status 4 is kept on every early failure return. Status 0 means a format was resolved,
        ' and 162 means no source gave a format.
        ResponseMessage.iStatusCode = 4
        ResponseMessage.sStatusMessage = ""

        ' The internal/external choice selects which format field is read at every level, so it
        ' cannot be left unspecified.
        If IOrE = cEnums.eIntExt.NotSet Then
            ResponseMessage.sStatusMessage = My.Resources.ResourcesNew.ERROR_Format_Type_must_be_Specified_to_Retrieve_Format
            Return ResponseMessage
        End If

        ' With DontReClassify and no code supplied, the unit's last waste code is used as the
        ' specific code.
        If PARAM_TypeOfClassification = cEnums.eTypeOfClassification.DontReClassify AndAlso String.IsNullOrEmpty(AdditionalSpecificWasteCode) Then
            mRetVal.r = cUnit.GetStringField(Unit, cUnit.eHZT_Storage_Units.HZ_LastWaste, AdditionalSpecificWasteCode, eStorageUnits.HZP_Storage_Units)
            If Not mRetVal.r.IsValid Then
                ResponseMessage.sStatusMessage = String.Format(My.Resources.ResourcesNew.INFO_Storage_Unit, Unit) & mRetVal.r.Message
                Return ResponseMessage
            End If
        End If

        Dim MostHazardousWasteCode As String = Nothing
        ' With DontReClassify and a specific code present, the most-hazardous lookup is skipped
        ' and the existing code is kept.
        If Not String.IsNullOrEmpty(AdditionalSpecificWasteCode) AndAlso PARAM_TypeOfClassification = cEnums.eTypeOfClassification.DontReClassify Then GoTo List5060WasteStream

        'Get the Most Hazardous Waste Code for a storage unit
        Dim mostHazardousHZ5010Result = Await GetTopHazardWasteCode(PARAM_TypeOfClassification, Unit, MostHazardousWasteCode, PARAM_UnitIsSourceOrTarget, AdditionalSpecificWasteCode)
        Dim hz5010Result = mostHazardousHZ5010Result
        ' Any nonzero status from the most-hazardous lookup stops resolution with the default
        ' status 4.
        If hz5010Result.iStatusCode <> 0 Then
            ResponseMessage.sStatusMessage = String.Format(My.Resources.ResourcesNew.INFO_Storage_Unit, Unit) & hz5010Result.sStatusMessage
            Return ResponseMessage
        End If

        MostHazardousWasteCode = hz5010Result.sMostHazardousWasteCode

List5060WasteStream:
        'If the Additional Specific Waste Code (such as from Containers Last Waste record in the Unit Chemical file was supplied to this function) 
        'then use it. If not use the Most Hazardous Waste Code that was returned by the above call.
        If String.IsNullOrEmpty(MostHazardousWasteCode) Then MostHazardousWasteCode = AdditionalSpecificWasteCode

        'If this is null then we default to the Container/Containers Unit Type and Size Label.
        If Not String.IsNullOrEmpty(MostHazardousWasteCode) Then

            'If External/..... Format for Waste Stream
            If IOrE = cEnums.eIntExt.External Then
                ' Format precedence: the waste code's format, then the unit type's format, then
                ' the system default. An empty format at one level falls through to the next. A
                ' failed lookup stops with that message.
                mRetVal.r = cWasteMaster.GetStringField(MostHazardousWasteCode, cWasteMaster.eWasteMasterField.HZ_ExternalFormatName, LabelFormat)
            Else
                mRetVal.r = cWasteMaster.GetStringField(MostHazardousWasteCode, cWasteMaster.eWasteMasterField.HZ_InternalFormatName, LabelFormat)
            End If
            If Not mRetVal.r.IsValid Then
                ResponseMessage.sStatusMessage = String.Format("Format for Container {0}.", Unit) & mRetVal.r.Message
                Return ResponseMessage
            End If
            ' An empty format for the waste code is not an error. Resolution continues with the
            ' unit type.
            If LabelFormat <> "" Then
                ResponseMessage.LabelFormat = LabelFormat
                ResponseMessage.iStatusCode = 0
                Return ResponseMessage
            End If
        End If

        'If External/..... Format for Container/Containers Unit Type and Size
        'Get the Container Type
        Dim ContainerType As String = ""
        ' This is reached when there is no waste code, or when the waste code has no format of the
        ' requested kind.
        mRetVal.r = GetStringField(Unit, eHZT_Storage_Units.HZ_UnitType, ContainerType, eStorageUnits.HZP_Storage_Units)
        If Not mRetVal.r.IsValid Then
            ResponseMessage.sStatusMessage = mRetVal.r.Message
            Return ResponseMessage
        End If
        'We have a valid Unit Type, Get the external/internal format for that type
        mRetVal.r = cUnitTypes.GetFormat(ContainerType, IOrE, LabelFormat)
        If Not mRetVal.r.IsValid Then
            ResponseMessage.sStatusMessage = String.Format("Format for Container {0}, Container Type {1}", Unit, ContainerType) & mRetVal.r.Message
            Return ResponseMessage
        End If
        ' An empty format for the unit type falls through to the system default.
        If LabelFormat <> "" Then
            ResponseMessage.LabelFormat = LabelFormat
            ResponseMessage.iStatusCode = 0
            Return ResponseMessage
        End If
        'This shouldn't happen as (External/Internal) default label format is always configured in the system...
        'If external/internal Format for Container/Containers Unit Type and Size is not configured...
        'use the External/Internal default format from System Params.
        If IOrE = cEnums.eIntExt.External Then
            ' The result of this lookup is not tested. Only whether LabelFormat is empty decides
            ' success.
            mRetVal.r = cSysParams.GetStringField(cSysParams.eField.HZ_DefaultExternalFormat, LabelFormat)
        Else
            mRetVal.r = cSysParams.GetStringField(cSysParams.eField.HZ_DefaultInternalFormat, LabelFormat)
        End If
        If LabelFormat <> "" Then
            ResponseMessage.LabelFormat = LabelFormat
            ResponseMessage.iStatusCode = 0
            Return ResponseMessage
        End If
        ' Reached only when the waste code, unit type and system default all gave an empty format.
        ResponseMessage.iStatusCode = 162
        ResponseMessage.sStatusMessage = My.Resources.ResourcesNew.ERROR_Could_not_Resolve_Label_Format
        Return ResponseMessage

    End Function

#End Region

#End Region

End Class
