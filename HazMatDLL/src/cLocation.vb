Imports HazMat.DataObjects

Public Class cLocation
    '==============================================================
    'Summary: This Class is a Container for all Functions having to 
    '         do with HZT_Location Table 
    '==============================================================


    Private Shared bRecordExists As Boolean

    ''' <summary>
    ''' ReturnLocationDesc is reset first, so a failed check never returns an earlier description.
    ''' </summary>
    Public Shared Function Exists(ByVal Site As String, _
                                  ByVal Zone As String, _
                                  ByVal Location As String, _
                                  Optional ByRef ReturnLocationDesc As String = "") As cRetval
        '----------------------------------------------------------------
        '  Desc:      Checks to see if HZT_Location exists in Zone within Site
        '             given HZT_Location, Zone, and Site.  Optionally
        '             returns HZT_Location Description in ReturnLocationDesc 
        '             parameter.
        'Parms:      Site Name, Zone Name, HZT_Location Name, HZT_Location 
        '             Description (Returned value)
        '----------------------------------------------------------------
        ReturnLocationDesc = "" ' Initialize

        Dim dt As New List(Of HZP_Location)
        ' A query failure is reported as Error, distinct from Invalid for a location that is not
        ' found.
        If Not IMECdb.ExecuteScalar(Of HZP_Location)(SQLs.Query.Location_SelectField("HZ_Description", Site, Zone, Location), dt, "U") Then
            Return New cRetval(eRetval.Error, _
                               String.Format(My.Resources.ResourcesNew.ERROR_Verifying_Location_Exists_in_Zone, _
                               Location, Site, Zone))
        End If


        ' Any row means the location exists. The first row's description is used, and a null
        ' description becomes "".
        If dt.Count > 0 Then
            If dt(0).HZ_Description = Nothing Then
                ReturnLocationDesc = ""
            Else
                ReturnLocationDesc = dt(0).HZ_Description.ToString
            End If

            Return New cRetval(eRetval.Valid)
        End If
        '-----------------------------------------------------
        ' If here, record was not found, so figure out why i.e. was it because the Zone was invalid?
        '-----------------------------------------------------
        mRetVal.r = cZone.Exists(Site, Zone)

        ' With no row found, the zone is checked to tell a missing location from a missing zone. A
        ' valid zone means only the location is absent.
        If mRetVal.r.IsValid Then ' Zone is indeed valid, so record was just not found.
            Return New cRetval(eRetval.Invalid, _
                                   String.Format(My.Resources.ResourcesNew.ERROR_Location_Does_not_Exist_in_Zone, _
                                                 Location, Site, Zone))
        ElseIf mRetVal.r.IsError Then ' Got back an Error when checkinh Zone Validity
            ' A failure while checking the zone is returned as an error with a location-validation
            ' prefix.
            Return mRetVal.r.PrefixWith(My.Resources.ResourcesNew.ERROR_Could_not_Validate_Location)
        End If

        ' At this point, Zone record wasn't found, so there wasn't another Error so it must not have existed
        Return mRetVal.r.PrefixWith(My.Resources.ResourcesNew.ERROR_Zone_Location_is_Invalid)


    End Function

End Class
