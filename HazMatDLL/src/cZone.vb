' Reads and checks zone records for a site, either through SQL built by the Query helpers and run
' via IMECdb, or through the store manager in GetTypeOfZone. Most checks return a cRetval: Valid
' when the condition holds, Invalid when it fails, and Error when the lookup fails or, in some
' methods, when the zone is missing. A failed IMECdb call also broadcasts an "ERROR" message
' app-wide before these methods build their own result. Option Compare Text makes every = and <>
' string test below case-insensitive, so a stored "y" or "n" matches "Y" or "N".
Option Compare Text

Imports System.Collections.Generic
Imports HazMat.DataObjects
Imports HazMat.DataStore.Abstractions
Imports HazMatDLL.SQLs
Imports HazMatDLL.SubRoutines.HZ5010

Public Class cZone

    ''' <summary>
    ''' Table name passed to every ZoneFieldList, so the field lists always target HZP_Zone.
    ''' </summary>
    Private Const BaseTable As String = "HZP_Zone"
    ''' <summary>
    ''' Shared target for the scalar results of IsActive, IsCompliance, both single-zone Exists
    ''' overloads and LocationRequired; each call overwrites the value left by the one before.
    ''' </summary>
    Shared o As Object
    ''' <summary>
    ''' Shared holder for the result of a nested call, so each method that sets it replaces the last
    ''' value.
    ''' </summary>
    Private Shared r As cRetval
    ''' <summary>
    ''' Resolved once through the DependencyService when the class is first used; GetTypeOfZone
    ''' reads zones and zone types through it.
    ''' </summary>
    Private Shared storeManager As IStoreManager = Xamarin.Forms.DependencyService.Get(Of IStoreManager)()
    Private Shared msg As String = ""

    ''' <summary>
    ''' Field list bound to HZP_Zone, used to choose which columns GetRow selects.
    ''' </summary>
    Public Class ZoneFieldList : Inherits cFieldList(Of eHZT_Zone)
        Public Sub New()
            MyBase.New(BaseTable)
        End Sub
    End Class

    ''' <summary>
    ''' The member names are used as column names, because GetField passes Field.ToString straight
    ''' into the select query.
    ''' </summary>
    Public Enum eHZT_Zone
        HZ_Active
        HZ_ComplianceEmail
        HZ_DateTimeLastSeen
        HZ_DefaultDays
        HZ_Dept
        HZ_Description
        HZ_HazOnly
        HZ_LocationReqd
        HZ_NonHazOnly
        HZ_PickUpBizCard
        HZ_Reference
        HZ_Site
        HZ_SiteRoute
        HZ_SiteRouteSeq
        HZ_Waste
        HZ_WasteDesc
        HZ_Zone
        HZ_ZoneType
    End Enum

#Region "SELECT functions retreive one or more fields from the Zone table"
    Public Shared Function GetRow(Site As String, Zone As String, ByRef Row As HZP_Zone, Optional FieldList As ZoneFieldList = Nothing) As cRetval
        If (FieldList Is Nothing) Then
            FieldList = New ZoneFieldList
        End If
        Dim dt As List(Of HZP_Zone) = Nothing
        ' IMECdb.ExecuteQuery also returns True for an Invalid result, so only a real query
        ' failure takes this branch.
        If Not IMECdb.ExecuteQuery(Of HZP_Zone)(Query.Zone_SelectField(FieldList.List(True), Site, Zone), dt) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Looking_Up_Details_for_Zone, Site, Zone))
        End If

        ' With no row, Exists works out whether the zone is missing from this site or missing
        ' altogether, and its result is returned.
        If dt.Count = 0 Then
            Return Exists(Site, Zone)
        End If

        Row = dt(0)
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function GetZonesNotInspectedThisWeek(Year As String, Site As String, WeekOfYear As Short, InspectionStatus As Integer, OnlyInspectionZones As Boolean, MandatoryZones As Boolean, ByRef dtZonesNotInspectedThisWeek As List(Of HZP_Zone)) As cRetval
        Dim msg As String = ""
        ' Single quotes are doubled before the site is put into the SQL, so a site of O'Hare
        ' becomes 'O''Hare', and a Nothing site becomes ''.
        Dim sCompleteCriteria As String = String.Format(" zone.HZ_Site = '{0}' ", If(Site, "").Replace("'", "''"))
        Try
            'Only Inspection Zones
            If OnlyInspectionZones Then sCompleteCriteria += " AND (zone.HZ_IsToBeInspected_YN IS NULL OR zone.HZ_IsToBeInspected_YN = 'Y') "
            'Mandatory Zones
            If MandatoryZones Then sCompleteCriteria += " AND (zone.HZ_InspectionIsMandatory_YN = 'Y') "
            'Inspection Complete / Incomplete
            If InspectionStatus = 0 Then ' Inspection is not started yet or complete.
                ' Status 0 keeps zones with no inspection header for that year and week. Any other
                ' status takes the Else branch, which keeps zones whose header has a null finished
                ' date.
                sCompleteCriteria += String.Format(" AND NOT EXISTS ( SELECT 1 FROM HZP_SELRIZA_Inspection_Results_Header res WHERE res.HZ_Year = '{0}' AND res.HZ_WeekOfYear = {1} AND res.HZ_Site = zone.HZ_Site AND res.HZ_Zone = zone.HZ_Zone ) ", If(Year, "").Replace("'", "''"), WeekOfYear)
            Else ' Inspection is Incomplete
                sCompleteCriteria += String.Format(" AND EXISTS ( SELECT 1 FROM HZP_SELRIZA_Inspection_Results_Header res WHERE res.HZ_Year = '{0}' AND res.HZ_WeekOfYear = {1} AND res.HZ_Site = zone.HZ_Site AND res.HZ_Zone = zone.HZ_Zone AND res.HZ_FinishedDate IS NULL ) ", If(Year, "").Replace("'", "''"), WeekOfYear)
            End If

            ' Only HZ_Zone and HZ_Description are selected, so the other HZP_Zone properties in
            ' the list keep their defaults. Rows are ordered by description.
            If Not IMECdb.ExecuteQuery(Of HZP_Zone)(String.Format("SELECT zone.HZ_Zone, zone.HZ_Description FROM HZP_Zone zone WHERE  {0} ORDER BY zone.HZ_Description", sCompleteCriteria), dtZonesNotInspectedThisWeek) Then
                msg = My.Resources.ResourcesNew.ERROR_Executing_Query_to_Retrieve_Inspected_Zones_This_Week
                Return New cRetval(eRetval.Error, msg)
            End If
            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            Return New cRetval(eRetval.Error, "Exception within 'frmInspectZone.GetZonesNotInspectedThisWeek()'. Ex = " & ex.Message)
        End Try
    End Function

    Public Shared Function GetStringField(Site As String, Zone As String, Field As eHZT_Zone, ByRef Value As String) As cRetval
        Dim vValue As Object = Nothing
        r = GetField(Site, Zone, Field, vValue)
        If Not r.IsValid Then
            Return r
        Else
            ' A null column comes back as Nothing and is turned into "", so callers get an empty
            ' string instead of an exception from ToString.
            If (vValue Is Nothing) OrElse (vValue Is vbNullChar) OrElse (vValue Is Nothing) Then
                vValue = ""
            End If
            Value = vValue.ToString
            Return New cRetval(eRetval.Valid)
        End If
    End Function

    Public Shared Function GetField(Site As String, Zone As String, Field As eHZT_Zone, ByRef Value As Object) As cRetval
        ' The first query reads the requested column into Value. Nothing here can mean either a
        ' null column or a missing row.
        If Not IMECdb.ExecuteScalar(Of String)(Query.Zone_SelectField(Field.ToString, Site, Zone), Value) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Zone_Field, Field.ToString))
        End If

        Dim ZoneValue As Object = ""
        ' The second query reads the key column itself, so a missing row can be told apart from a
        ' null field.
        If Not IMECdb.ExecuteScalar(Of String)(Query.Zone_SelectField(eHZT_Zone.HZ_Zone.ToString, Site, Zone), ZoneValue) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Zone_Field, Field.ToString))
        End If

        ' A missing zone is Invalid, while a zone that exists with a null field is still Valid,
        ' with Value left as Nothing.
        If ZoneValue Is Nothing Then
            Return New cRetval(eRetval.Invalid, "Zone " & Zone & " does not exist")
        End If
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function IsActive(Site As String, Zone As String) As cRetval
        ' The value goes into the shared field o.
        If Not IMECdb.ExecuteScalar(Of String)(Query.Zone_SelectField("HZ_Active", Site, Zone), o) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Getting_Active_Status_of_Zone_in_Site, Zone, Site))
        End If
        ' No row means the zone does not exist, which is reported as an Error, not Invalid.
        If o Is Nothing Then
            Return New cRetval(eRetval.Error, String.Format("Zone {0} in Site {1} does not exist.", Zone, Site))
        End If
        ' Empty or "0" means inactive. Any other value, such as "1", counts as active.
        If String.IsNullOrEmpty(o) OrElse (o Is vbNullChar) OrElse (o Is Nothing) OrElse (o.ToString = "0") Then
            Return New cRetval(eRetval.Invalid)
        End If
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function IsCompliance(Site As String, Zone As String) As cRetval
        If Not IMECdb.ExecuteScalar(Of String)(Query.Zone_GetCompliance(Site, Zone), o) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Getting_Compliance_Status_of_Zone_in_Site, Zone, Site))
        End If
        ' Unlike IsActive, a missing zone is Invalid here, not Error. Nothing, empty or "N" gives
        ' Invalid.
        If (o Is Nothing) OrElse (o Is vbNullChar) OrElse (o Is Nothing) OrElse String.IsNullOrEmpty(o) OrElse (o.ToString = "N") Then
            Return New cRetval(eRetval.Invalid)
        End If
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function Exists(Site As String, Zone As String) As cRetval
        If Not IMECdb.ExecuteScalar(Of String)(Query.Zone_SelectField("HZ_Zone", Site, Zone), o) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Verifying_Zone_In_Site_Exists, Zone, Site))
        End If
        ' The zone is not in this site, so the site-free overload is called only to choose the
        ' message. Both outcomes are Invalid.
        If o Is Nothing Then
            r = Exists(Zone)
            If r.IsValid Then
                Return New cRetval(eRetval.Invalid, String.Format("Zone {0} does not exist in Site {1}", Zone, Site))
            Else
                Return New cRetval(eRetval.Invalid, String.Format("Zone {0} does not exist.", Zone))
            End If
        End If
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Looks the zone up across all sites. Unlike the site overload, a missing zone is an Error
    ''' here.
    ''' </summary>
    Public Shared Function Exists(Zone As String) As cRetval
        If Not IMECdb.ExecuteScalar(Of String)(Query.Zone_SelectField("HZ_Zone", Zone), o) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Verifying_Zone_Exists, Zone))
        End If
        If o Is Nothing Then
            Return New cRetval(eRetval.Error, String.Format("Zone {0} does not exist.", Zone))
        End If
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function LocationRequired(Site As String, Zone As String) As cRetval
        If Not IMECdb.ExecuteScalar(Of String)(Query.Zone_SelectField("HZ_LocationReqd", Site, Zone), o) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Getting_Location_Required_Flag_for_Zone_in_Site, Zone, Site))
        End If
        If o Is Nothing Then
            Return New cRetval(eRetval.Error, String.Format("Zone {0} in Site {1} does not exist.", Zone, Site))
        End If
        ' Only the first character is checked, so "N" or "No" gives Invalid. Any other non-empty
        ' value means a location is required.
        If (o Is vbNullChar) OrElse (o Is Nothing) OrElse String.IsNullOrEmpty(o) OrElse (o.ToString.Substring(0, 1) = "N") Then
            Return New cRetval(eRetval.Invalid)
        End If
        Return New cRetval(eRetval.Valid)
    End Function
    ''' <summary>
    ''' Parses "Zone,Location" text. For example, "A1, B2" gives ReturnZone "A1" and ReturnLocation
    ''' "B2". Text after a second comma is ignored.
    ''' </summary>
    Public Shared Function Exists(Site As String, ZoneLocation As String, ByRef ReturnZone As String, ByRef ReturnLocation As String, Optional ByRef ReturnZoneDesc As String = "", Optional ByRef ReturnLocationDesc As String = "") As cRetval
        'clear returns
        ReturnZone = ""
        ' The outputs are cleared first so an early return never leaves values from an earlier
        ' call. ReturnZone is the only one set before the zone is validated.
        ReturnLocation = ""
        ReturnZoneDesc = ""
        ReturnLocationDesc = ""
        'check param
        If String.IsNullOrEmpty(ZoneLocation) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Could_Not_Parse_Zone_into_Zone_and_Location_Empty_or_Nothing, ZoneLocation))
        End If
        Dim s() As String = ZoneLocation.Split(","c)
        ReturnZone = s(0).Trim
        'validate zone, its value against Zone table
        r = GetStringField(Site, ReturnZone, eHZT_Zone.HZ_Description, ReturnZoneDesc)
        If Not r.IsValid Then
            Return r
        End If
        ' Input such as "A1" or "A1," has no usable location, so only the zone is validated and
        ' Valid is returned.
        If s.Length > 1 Then
            ReturnLocation = s(1).Trim
            If ReturnLocation <> "" Then
                ' The location check result is returned with the original input added as a prefix,
                ' so the message shows what the user entered.
                Return cLocation.Exists(Site, ReturnZone, ReturnLocation, ReturnLocationDesc).
                    PrefixWith(My.Resources.ResourcesNew.ERROR_Invalid_Location_Suffix & " " & ZoneLocation & ".")
            End If
        End If
        Return New cRetval(eRetval.Valid)
    End Function
    Public Shared Function WasteAllowedInZone(sSite As String, sZone As String, sWasteCode As String) As cRetval
        'Checks whether HazOnly is set to Y in the Zone record; that 
        Dim z As New ZoneFieldList
        ' Only the two restriction flags are requested for the zone row.
        z.AddRange(New eHZT_Zone() {eHZT_Zone.HZ_HazOnly, eHZT_Zone.HZ_NonHazOnly})
        Dim zone As HZP_Zone = Nothing
        r = GetRow(sSite, sZone, zone, z)
        If Not r.IsValid Then
            Return r
        End If
        Dim sHazOnly As String = zone.HZ_HazOnly
        Dim sNonHazOnly As String = zone.HZ_NonHazOnly
        Dim sWasteIsHazardous As String = Nothing
        r = cWasteMaster.GetStringField(sWasteCode, cWasteMaster.eWasteMasterField.HZ_IsHazardous, sWasteIsHazardous)
        If Not r.IsValid Then
            Return r
        End If
        ' A waste whose hazardous flag is "Y" is rejected by a non-hazardous-only zone.
        If ((sWasteIsHazardous = "Y") And (sNonHazOnly = "Y")) Then
            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Only_WasteType1_Waste_in_Zone_Waste_is_WasteType2, "", sZone.Trim, sWasteCode.Trim, "non-hazardous", "hazardous"))
        End If
        ' Any other flag value, including Nothing, which compares equal to "", counts as
        ' non-hazardous and is rejected by a hazardous-only zone.
        If ((sWasteIsHazardous <> "Y") And (sHazOnly = "Y")) Then
            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Only_WasteType1_Waste_in_Zone_Waste_is_WasteType2, "", sZone.Trim, sWasteCode.Trim, "hazardous", "non-hazardous"))
        End If
        ' When both flag checks pass, the result comes from the hazard class check for the waste
        ' code at this site and zone.
        Return HazardClass_CheckIfAllowedAtSiteZone(cEnums.eTypeOfTrackedItem.WasteCode, "", "", "", "", sWasteCode, "", "", sSite, sZone)
    End Function
#End Region

    ''' <summary>
    ''' Works out the zone's category from its zone type record, read through the store manager
    ''' instead of SQL.
    ''' </summary>
    Public Shared Async Function GetTypeOfZone(ZoneID As String) As Task(Of ResponseMessage)
        Dim responseMsg As New ResponseMessage

        Dim zone As HZP_Zone = Nothing
        Dim zoneType As HZP_Zone_Types = Nothing
        Try
            If (String.IsNullOrWhiteSpace(ZoneID)) Then
                msg = "Cannot determine the [Type of Zone] as no Zone ID value has been specified."
                responseMsg.RetVal = New cRetval(eRetval.Error, msg)
                Return responseMsg
            End If

            Dim zones = Await storeManager.ZoneStore.GetZoneByString(ZoneID)
            ' Only the first zone that matches the ID is used.
            zone = zones.FirstOrDefault
            If (zone Is Nothing) Then
                msg = String.Format("Cannot determine the [Type of Zone] as no Zone record was found for the Zone ID ({0}).", ZoneID)
                responseMsg.RetVal = New cRetval(eRetval.Error, msg)
                Return responseMsg
            End If

            zoneType = Await storeManager.ZoneTypesStore.GetZoneTypeByName(zone.HZ_ZoneType)
            If (zoneType Is Nothing) Then
                msg = String.Format("Cannot determine the [Type of Zone] for the Zone ID ({0}) as no [Zone Type] record was found for the associated Zone Type ID ({1})", ZoneID, zone.HZ_ZoneType)
                responseMsg.RetVal = New cRetval(eRetval.Error, msg)
                Return responseMsg
            End If

            ' Flags are trimmed and upper-cased, so " y " counts. They are tested in order:
            ' accumulation, compliance, disposal, then washer, and the first match wins. A type
            ' flagged both accumulation and washer is therefore AccumulationZone.
            If (Not String.IsNullOrWhiteSpace(zoneType.HZ_AccumulationZone_YN) AndAlso (zoneType.HZ_AccumulationZone_YN.Trim.ToUpper = "Y")) Then
                responseMsg.TypeOfZone = cEnums.eTypeOfZone.AccumulationZone
            ElseIf (Not String.IsNullOrWhiteSpace(zoneType.HZ_ComplianceZone) AndAlso (zoneType.HZ_ComplianceZone.Trim.ToUpper = "Y")) Then
                responseMsg.TypeOfZone = cEnums.eTypeOfZone.ComplianceZone
            ElseIf (Not String.IsNullOrWhiteSpace(zoneType.HZ_IsDisposalZone_YN) AndAlso (zoneType.HZ_IsDisposalZone_YN.Trim.ToUpper = "Y")) Then
                responseMsg.TypeOfZone = cEnums.eTypeOfZone.DisposalZone
            ElseIf (Not String.IsNullOrWhiteSpace(zoneType.HZ_WasherZone) AndAlso (zoneType.HZ_WasherZone.Trim.ToUpper = "Y")) Then
                responseMsg.TypeOfZone = cEnums.eTypeOfZone.WasherZone
            Else
                ' A type with none of the flags set defaults to ComplianceZone.
                responseMsg.TypeOfZone = cEnums.eTypeOfZone.ComplianceZone
            End If

            responseMsg.RetVal = New cRetval(eRetval.Valid)
            Return responseMsg
        Catch ex As Exception
            ' The text is stored in the shared msg field as well as in the returned result.
            msg = "Exception within [cZone.GetTypeOfZone()]. Ex = " & ex.Message
            responseMsg.RetVal = New cRetval(eRetval.Error, msg)
            Return responseMsg
        Finally
            If (zone IsNot Nothing) Then
                zone = Nothing
            End If

            If (zoneType IsNot Nothing) Then
                zoneType = Nothing
            End If
        End Try
    End Function

End Class
