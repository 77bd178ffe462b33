Option Compare Text

Imports HazMatDLL.SubRoutines.HZ5014

Namespace SubRoutines
Public Class HZ5024

    ''' <summary>
    ''' Values of ReclassifyUnitObject.gsWasteSelectionMode and gsClassifyMode (1 automatic and 2
    ''' manual classification).
    ''' </summary>
    Public Enum eWasteSelectionMode
        Unit = 1
        BySearch = 2
    End Enum

    Public Enum eClassifyMode
        FullDetails = 3
    End Enum

    ''' <summary>
    ''' Activates the container if its zone is active, sets compliance dates for non-standard zones
    ''' or bulk types, then sets DateTimeOldest by the waste's ageing rule. Returns Valid early once
    ''' compliance is already set, or when moving.
    ''' </summary>
    Public Shared Async Function SetAgeForUnit(Unit As String, Site As String, Zone As String, Location As String, TrackingID As String, MoveFlag As Boolean, ComplianceDate As Date?) As Task(Of cRetval)

        Dim ResponseMessage As New HZ5010.ResponseMessage
        Dim SU As HZP_Storage_Units = Nothing
        Dim SUT As HZP_Storage_Unit_Types = Nothing

        Dim TypeOfZone As HZ5010.ResponseMessage
        Dim r As cRetval

        Dim ContainerResult As Tuple(Of cRetval, HZP_Storage_Units) = Await cUnit.GetContainerObject(Unit)
        If ContainerResult.Item1.IsValid = False Then
            ' Failures are passed back with a step tag appended, so the caller can tell which
            ' check stopped the run.
            ContainerResult.Item1.AppendWith(Environment.NewLine & Environment.NewLine & "(SetAgeForUnit(1.0)")
            Return ContainerResult.Item1
        Else
            SU = ContainerResult.Item2
        End If

        '-- Validate Unit Type
        ResponseMessage = Await cUnitTypes.GetContainerTypeObject(SU.HZ_UnitType)
        If ResponseMessage.RetVal.IsValid = False Then
            ResponseMessage.RetVal.AppendWith(Environment.NewLine & Environment.NewLine & "(SetAgeForUnit(2.0)")
            Return ResponseMessage.RetVal
        Else
            SUT = ResponseMessage.HZP_Storage_Unit_Types
        End If

        '-- If a location was given, validate it.
        If String.IsNullOrEmpty(Location) = False Then
            r = cLocation.Exists(Site, Zone, Location, "")
            If r.IsValid = False Then Return r.PrefixWith("Failed to set Waste Age (SetAgeForUnit(3.0)):")
        End If

        '-- If the "DateTimeActive" is not set yet...
        If SU.HZ_DateTimeActive Is Nothing Then

            '-- Only if the Zone is Active.
            r = cZone.IsActive(Site, Zone)
            ' Error aborts. Invalid means the zone is inactive, so activation is skipped and the
            ' run goes on.
            If r.IsError Then Return r
            If r.IsValid Then

                '-- Set the units DateTimeActive
                If Await SQLs.Update.StorageUnit_Activate(Site, Unit) = False Then
                    Return New cRetval(eRetval.Error, String.Format("Failed to set DateTimeActive for Container ({0}) in Site ({1}). (SetAgeForUnit(4.0))", Unit, Site))
                End If

                '-- All storage containers DateTimeMax must be basedd on the DateTimeActive
                '-- If the DateTimeMax was changed then the Oldest must be check to update it also
                r = Await cUnit.SetDateTimeMax(Unit, Site, Zone, Location)
                If r.IsError Then Return r

            End If

        End If

        '-- If the DateTimeCompliance is already set then no need to set it again...
        If SU.HZ_DateTimeCompliance IsNot Nothing Then
            ' Also skips the TrackingID and DateTimeOldest steps below.
            Return New cRetval(eRetval.Valid)
        End If

        '-- Get the type of Zone
        TypeOfZone = Await cZone.GetTypeOfZone(Zone)
        If TypeOfZone.RetVal.IsValid = False Then Return TypeOfZone.RetVal

        '-- If the type of Zone calls for it or the Unit is Bulk...
        If TypeOfZone.TypeOfZone <> 0 OrElse SUT.HZ_IsBulk_YN?.ToUpper.Trim = "Y" Then

            '-- Set the ComplianceDateTime for the container.
            If Await SQLs.Update.StorageUnit_SetDateTimeCompliance(Unit, ComplianceDate, False) = False Then
                Return New cRetval(eRetval.Error, String.Format("Failed to update ComplianceDateTime for Unit {0}.", Unit))
            End If

            '-- Set Unit's "DateTimeOldest" to "Now" and set the Unit's "WasteAge" = "Now - DateTimeOldest".
            r = Await cUnit.SetDateTimeOldestToNow(Unit)
            If r.IsError Then Return r

            '-- Create "WasteAge" Expire & Warning Tasks
            r = Await cUnit.SetComplianceDaysToZoneComplianceDays(Unit)
            If r.IsError Then Return r

        End If

        ' A move returns before DateTimeOldest is taken from the waste.
        If MoveFlag = True Then Return New cRetval(eRetval.Valid)

        '-- Make sure TrackingID is filled in...
        If String.IsNullOrEmpty(TrackingID) Then
            r = cUnit.GetFirstTrackingID(Unit, TrackingID)
            If r.IsError Then Return r
            ' If no TrackingID is found, the run ends as Valid with DateTimeOldest left as it is.
            If r.IsInvalid Then Return New cRetval(eRetval.Valid)
        End If

        Dim WasteGUID As String = ""
        r = cTrackedItem.GetStringField(TrackingID, cTrackedItem.eHZT_TrackingID.HZ_Waste, WasteGUID, SQLs.eTrackingID.HZP_TrackingID)
        If r.IsValid = False Then Return r

        ' Valid means the waste ages by unit, so DateTimeOldest follows DateTimeActive. Otherwise
        ' it follows the oldest item's date.
        r = cWasteMaster.IsAgeMethodByUnit(WasteGUID)
        If r.IsError Then Return r
        If r.IsValid Then

            If Await SQLs.Update.StorageUnit_SetDateTimeOldestToDateTimeActive(Unit) = False Then
                Return New cRetval(eRetval.Error, String.Format("Error setting DateTimeOldest for unit {0} to its DateTimeActive. (24E)", Unit))
            End If

        Else

            Dim strJulian As Object = Nothing
            If IMECdb.ExecuteScalar(Of String)(SQLs.Query.StorageUnit_GetMinOriginalDate(Unit), strJulian, "U") = False Then
                Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Getting_Oldest_Date_in_Unit & " (24DA)", Unit))
            Else
                ' A null or empty result skips the update.
                If strJulian IsNot Nothing AndAlso String.IsNullOrEmpty(CStr(strJulian)) = False Then
                    ' CDate throws InvalidCastException on text that is not a date.
                    Dim intJulian As Date = CDate(strJulian)
                    If Await SQLs.Update.StorageUnit_SetDateTimeOldestIfOlder(Unit, intJulian) = False Then
                        Return New cRetval(eRetval.Error, String.Format("Error setting DateTimeOldest for unit {0} to date of its oldest item. (24DB)", Unit))
                    End If
                End If
            End If

        End If

        Return New cRetval(eRetval.Valid)

    End Function

End Class
End Namespace
