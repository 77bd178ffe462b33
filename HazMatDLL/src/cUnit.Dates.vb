' Shared async helpers on cUnit that read and write the date, compliance and GPS fields of a
' storage unit record. SetDateTimeMax does the real work: it reads default-day values for the
' unit, its zone and an optional location through synchronous ExecuteScalar lookups, picks the
' smallest positive one, adds it to the unit's oldest date from IsActive, and writes the result
' only if it is earlier than the stored maximum. The other methods each await a single Update
' call, turning a False result into an error cRetval that names the unit and returning Valid
' otherwise. Option Compare Text makes string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Globalization
Imports System.Threading.Tasks
Imports HazMatDLL.SQLs

Partial Public Class cUnit

    ''' <summary>
    ''' Returns Valid without writing when no source has a positive default-days value, and returns
    ''' an error when a lookup fails, a named location has no row, or the unit is not active.
    ''' </summary>
    Public Shared Async Function SetDateTimeMax(ByVal Unit As String, ByVal Site As String, ByVal Zone As String, ByVal Location As String) As Task(Of cRetval)

        'Add up the Default Days of the Unit, Zone_Type, and Location (if it is not empty, null,'')
        'Default Days of each of these is an amount of time. We want the smallest one (of the non-zero values
        'Add the smallest value to the DateTimeOldest and store it in the DateTimeMax

        Dim UnitDefaultDays As Decimal
        ' Holds the zone's default days despite its name, since it is filled from the
        ' Zone_SelectField query.
        Dim SiteDefaultDays As Decimal
        Dim LocationDefaultDays As Decimal

        ' Shared output holder, reused by each scalar lookup below.
        Dim obj As Object = Nothing

        'Unit
        If IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_SelectField("HZ_DefaultDays", Unit, eStorageUnits.HZP_Storage_Units), obj, "U") = False Then
            Return New cRetval(eRetval.Error, String.Format("Failed to retrieve Default Days for Unit {0}", Unit))
        End If
        If obj Is Nothing Then
            ' A missing unit value counts as zero, which the minimum search later skips as "not
            ' set".
            UnitDefaultDays = 0
        Else
            ' InvariantCulture makes a stored "2.5" parse as 2.5 whatever the thread culture is.
            UnitDefaultDays = Decimal.Parse(obj.ToString, CultureInfo.InvariantCulture)
        End If

        'Zone_Type
        If IMECdb.ExecuteScalar(Of String)(Query.Zone_SelectField("HZ_DefaultDays", Site, Zone), obj, "U") = False Then
            Return New cRetval(eRetval.Error, String.Format("Failed to retrieve Default Days for Zone {0} in Site {1}", Zone, Site))
        End If
        If obj Is Nothing Then
            SiteDefaultDays = 0
        Else
            SiteDefaultDays = Decimal.Parse(obj.ToString, CultureInfo.InvariantCulture)
        End If

        'Location
        If Location Is Nothing OrElse Location = "" Then
            ' With no location given, no lookup is made and the location adds no limit.
            LocationDefaultDays = 0
        Else
            If IMECdb.ExecuteScalar(Of String)(Query.Location_SelectField("HZ_DefaultDays", Site, Zone, Location), obj, "U") = False Then
                Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Failed_to_Retrieve_Default_Days_for_Location_in_Zone_in_Site_Generic, Location, Zone, Site))
            End If
            If obj Is Nothing Then
                ' Unlike the unit and zone lookups, a Nothing result here is treated as a missing
                ' location row and fails, while an empty string below means the field is unset.
                Return New cRetval(eRetval.Error, String.Format("Failed to retrieve Default Days for Location {0} in Zone {1} in Site {2}, does not exist.", Location, Zone, Site))
            Else
                If String.IsNullOrEmpty(obj) Then
                    LocationDefaultDays = 0
                Else
                    LocationDefaultDays = Decimal.Parse(obj.ToString, CultureInfo.InvariantCulture)
                End If
            End If
        End If

        'Find smallest default days (non-zero)
        Dim SmallestDefaultdays As Decimal = Decimal.MaxValue
        ' Example: unit 0, zone 7, location 3. The unit is skipped as non-positive, the zone gives
        ' 7, and the location lowers the result to 3.
        If UnitDefaultDays > 0 And UnitDefaultDays < SmallestDefaultdays Then SmallestDefaultdays = UnitDefaultDays
        If SiteDefaultDays > 0 And SiteDefaultDays < SmallestDefaultdays Then SmallestDefaultdays = SiteDefaultDays
        If LocationDefaultDays > 0 And LocationDefaultDays < SmallestDefaultdays Then SmallestDefaultdays = LocationDefaultDays
        ' Every value was zero or negative, so there is no deadline to compute.
        If SmallestDefaultdays = Decimal.MaxValue Then Return New cRetval(eRetval.Valid) ' no defalt days property set

        Dim DateTimeOldest As DateTime
        ' IsActive fills DateTimeOldest; an Invalid result means the unit is not active, so no
        ' base date exists.
        Dim rv As cRetval = cUnit.IsActive(Unit, DateTimeOldest)
        If rv.IsError Then Return rv
        If rv.IsInvalid Then Return New cRetval(eRetval.Error, String.Format("Unit {0} is not activated, so DateTime Max cannot be set", Unit))

        'get the current DateTimeMax
        Dim DateTimeMax As Object = obj
        ' SQLite's datetime(..., 'unixepoch') turns stored epoch seconds into a text date that
        ' CDate can parse in the comparison below.
        If IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_SelectField("datetime(HZ_DateTimeMax, 'unixepoch')", Unit, eStorageUnits.HZP_Storage_Units), DateTimeMax, "U") = False Then
            Return New cRetval(eRetval.Error, String.Format("Failed to retrieve DateTimeMax for Unit {0}", Unit))
        End If
        If DateTimeMax Is Nothing Then
            ' An empty string makes the comparison below skip, so a unit without a maximum always
            ' gets the new value.
            DateTimeMax = ""
        End If

        'Set the Date 
        Dim NewDateTimeMax As DateTime = DateTimeOldest + TimeSpan.FromMinutes(SmallestDefaultdays * 24 * 60)
        'Unit has been emptied and immediately filled, 
        '   or if filled multiple times without a cycle, 
        '   or if filled then cycled and then filled before cycle has set the new datetimemax. Pickup is closer to pick up after the cycle.
        If DateTimeMax IsNot Nothing AndAlso Not String.IsNullOrEmpty(DateTimeMax) AndAlso NewDateTimeMax >= CDate(DateTimeMax) Then Return New cRetval(eRetval.Valid)

        ' Only reached when there is no stored maximum or the new one is earlier. With a stored
        ' maximum 10 days out and a new one 3 days out, the new value is written. A later or equal
        ' new value returns early, so the earliest deadline is kept.
        If Not Await Update.StorageUnit_SetHZ_DateTimeMax(Unit, NewDateTimeMax) Then
            Return New cRetval(eRetval.Error, String.Format("Failed to update DateTimeMax for Unit {0}.", Unit))
        End If

        Return New cRetval(eRetval.Valid)

    End Function

    ''' <summary>
    ''' Copies the compliance days of the unit's zone type onto the unit itself.
    ''' </summary>
    Public Shared Async Function SetComplianceDaysToZoneComplianceDays(ByVal Unit As String) As Task(Of cRetval)

        Dim complianceDays As Object = Nothing
        If IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_SelectComplianceDaysOfZoneType(Unit), complianceDays, "U") = False Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Failed_to_get_Compliance_Days_for_Zone_Type_of_Unit, Unit))
        End If

        Dim sComplianceDays As String = Nothing

        If complianceDays Is Nothing Then
            ' A Nothing result is still written, as an empty string, instead of being treated as
            ' an error.
            sComplianceDays = ""
        Else
            ' Relies on an implicit Object-to-String conversion.
            sComplianceDays = complianceDays
        End If

        If Not Await Update.StorageUnit_SetComplainceDays(Unit, sComplianceDays) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Failed_to_Update_Compliance_Days_for_Unit, Unit))
        End If

        Return New cRetval(eRetval.Valid)

    End Function

    ''' <summary>
    ''' Sets complaince date for a unit
    ''' </summary>
    ''' <param name="UnitID">Subject storage unit</param>
    ''' <param name="ComplianceDate">New Compliance Date</param>
    ''' <param name="AllowedToSetIfSetAlready">True if we change the date even if it was already set, false for set only if not set previously</param>
    ''' <returns>Result of the command</returns>
    Public Shared Async Function SetDateTimeTimeComplianceIfNewDateIsOlder(ByVal UnitID As String, ByVal ComplianceDate As DateTime, ByVal AllowedToSetIfSetAlready As Boolean) As Task(Of cRetval)
        ' The older-date check and the AllowedToSetIfSetAlready rule run entirely inside the
        ' Update call. The method name is appended to the error text so the failure can be traced
        ' to this wrapper.
        If Not Await Update.StorageUnit_SetDateTimeTimeComplianceIfNewDateIsOlder(UnitID, ComplianceDate, AllowedToSetIfSetAlready) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Failed_to_Update_Compliance_Date_for_Unit & " [cUnit.SetDateTimeTimeComplianceIfNewDateIsOlder()]", UnitID))
        End If
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Async Function StorageUnit_SetDateTimeCompliance(ByVal Unit As String, ByVal ComplianceDate As Nullable(Of DateTime), ByVal AllowedToSetIfSetAlready As Boolean) As Task(Of cRetval)

        ' A Nothing ComplianceDate is passed through unchanged; how it is stored is decided by the
        ' Update call.
        If Not Await Update.StorageUnit_SetDateTimeCompliance(Unit, ComplianceDate, AllowedToSetIfSetAlready) Then
            Return New cRetval(eRetval.Error, String.Format("Failed to update Compliance Date for Unit {0}.", Unit))
        End If

        Return New cRetval(eRetval.Valid)

    End Function

    Public Shared Async Function SetDateTimeOldestToNow(ByVal Unit As String) As Task(Of cRetval)

        ' The current time is taken inside the Update call, not here.
        If Not Await Update.StorageUnit_SetDateTimeOldestToNow(Unit) Then
            Return New cRetval(eRetval.Error, String.Format("Failed to update DateTimeOldest for Unit {0}.", Unit))
        End If

        Return New cRetval(eRetval.Valid)

    End Function

    Public Shared Async Function SetDateTimeLastSeen(ByVal Unit As String) As Task(Of cRetval)

        ' As with the other wrappers, a False result from the update gives an Error that names the
        ' unit.
        If Not Await Update.StorageUnit_UpdateDateTimeLastSeen(Unit) Then
            Return New cRetval(eRetval.Error, String.Format("Error updating Date Time Last Seen for Unit {0}", Unit))
        End If

        Return New cRetval(eRetval.Valid)

    End Function

    Public Shared Async Function SetGPS(ByVal Unit As String, ByVal Unit_GPS As String) As Task(Of cRetval)

        If Not Await Update.StorageUnit_UpdateGPS(Unit, Unit_GPS) Then
            ' The error text comes from the localized resource file, with the unit filling its
            ' placeholder.
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Updating_GPS_for_Unit, Unit))
        End If

        Return New cRetval(eRetval.Valid)

    End Function

    Public Shared Async Function SetDateTimeCreated(ByVal Unit As String) As Task(Of cRetval)

        ' The creation date is chosen inside the Update call; no date is passed from here.
        If Not Await Update.StorageUnit_UpdateDateCreated(Unit) Then
            Return New cRetval(eRetval.Error, String.Format("Error updating Date Time Created for Unit {0}", Unit))
        End If

        Return New cRetval(eRetval.Valid)

    End Function

End Class
