' Records weekly zone inspections of storage units through a store manager obtained from the
' Xamarin.Forms DependencyService. RecordInspection is the entry point: it either saves each unit
' result, or only opens the zone header for the week, and it can then stamp the header as
' finished. Each unit save first makes sure the zone has a header row for that week. The private
' helpers report store failures as a cRetval instead of throwing, and RecordInspection turns the
' first failure into a single warning Msg_Action and stops. Finishing a zone must follow header
' creation, because the completion step reads the header row and fails when it is absent.
Imports System
Imports System.Collections.Generic
Imports System.Threading.Tasks
Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports HazMat.DataStore.Abstractions
Imports HazMat.Utilities.HelperFunctions
Imports Xamarin.Forms


Public Class ZoneInspection


#Region "Storage Unit Inspection - Changes for High Capacity Small Space Waste Storage Container Project"
    '----------------------------------------------------------------------------------------------------------------------------------------------
    '   Storage Unit Inspection - Changes for High Capacity Small Space Waste Storage Container Project
    '----------------------------------------------------------------------------------------------------------------------------------------------

    Public Async Function RecordInspection(Records As List(Of HZP_SELRIZA_Inspection_Results), user As HZT_Users, Optional completeInspection As Boolean = False, Optional processUnits As Boolean = True) As Task(Of List(Of Msg_Action))

        '-----------------------------------------------------------------------------------------------------------------
        '   RECORD ALL THE UNITS DATA THAT WAS ENTERED
        '-----------------------------------------------------------------------------------------------------------------
        Dim msg As String = ""
        ' Every message added here carries the same instruction string. After a failure, the list
        ' the caller receives holds only that failure's message.
        Dim ret As New List(Of Msg_Action)

        ' These shared settings are assigned on the model class before any store work in this
        ' method, and nothing here resets them afterwards.
        FENDELIOModelClass.LogController = "Quantify_Waste"
        FENDELIOModelClass.ControllerMethod = "POST"

        ' processUnits chooses between saving every unit result and only opening the zone header.
        ' With processUnits True and an empty list, nothing is written and, unless
        ' completeInspection is set, the success message is still returned.
        If processUnits Then

            For Each result In Records

                ' Units are saved one at a time in list order. A failure stops the loop, so units
                ' before it stay saved and units after it are never attempted.
                r = Await CreateInspectionRecord_SingleUnit_ForWeekOfYear(result)


                If Not r.IsValid Then

                    ret.Add(New Msg_Action() With {.Style = eMsgStyle.WarningMsg, .Type = r.Type, .Message = r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})

                    Return ret
                End If


                ' The flag is compared with the exact string "Y", so any other value, including
                ' Nothing or a lower-case "y", is treated as non-conforming.
                If result.HZ_Conforming_YN = "Y" Then
                    msg = $"The Unit ({result.HZ_Unit}) has been recoded as conforming."
                Else
                    msg = $"The Unit ({result.HZ_Unit}) has been recoded as non-conforming."
                End If


                ' The outcome of the last-seen update is not checked, so a failure here does not
                ' stop the inspection.
                r = Await cUnit.SetDateTimeLastSeen(result.HZ_Unit)


                If result.HZ_Conforming_YN = "Y" Then
                    msg = $"(Conforming Unit) - Week # ({result.HZ_WeekOfYear}), Zone ({result.HZ_Zone} [{result.HZ_Zone}]),  Unit ({result.HZ_Unit}) - Individually inspected."
                Else
                    msg = $"(Non-Conforming Unit) - Week # ({result.HZ_WeekOfYear}), Zone ({result.HZ_Zone} [{result.HZ_Zone}]),  Unit ({result.HZ_Unit}) - Individually inspected."
                End If


                ' CStr of the comparison passes "True" or "False". The site comes from the
                ' signed-in user rather than the record, and the outcome of the history call is
                ' not checked either.
                r = Await cAuditing.cSystemHistory.RecordStorageUnitInspected(CStr(result.HZ_Conforming_YN = "Y"), user.HZ_Site, msg)
            Next

        Else

            '-----------------------------------------------------------------------------------------------------------------
            '   RECORD THE ZONE AS COMPLETED
            '-----------------------------------------------------------------------------------------------------------------
            r = Await CreateInspectionHeaderRecord_ForWeekOfYearAndSiteZone(Records(0).HZ_Year, CInt(Records(0).HZ_WeekOfYear), Records(0).HZ_Site, Records(0).HZ_Zone, Records(0).HZ_InspectedBy)
            ' The header call above reads Records(0) without checking the count, so this branch
            ' needs at least one record. An empty list throws before reaching any Try.
            If Not r.IsValid Then
                ret.Add(New Msg_Action() With {.Style = eMsgStyle.WarningMsg, .Type = r.Type, .Message = r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                Return ret
            End If


        End If


        '------------------------------------------------------------------------------------------------
        '   RECORD THE ZONE AT FINISHED
        '------------------------------------------------------------------------------------------------
        If completeInspection Then

            ' Creating the header first guarantees the row that the completion step reads. If the
            ' row already exists, for example from the unit saves above, this call changes
            ' nothing. Records(0) must exist, because an empty list raises an exception here that
            ' is not turned into a message.
            r = Await CreateInspectionHeaderRecord_ForWeekOfYearAndSiteZone(Records(0).HZ_Year, CInt(Records(0).HZ_WeekOfYear), Records(0).HZ_Site, Records(0).HZ_Zone, Records(0).HZ_InspectedBy)
            If Not r.IsValid Then
                ret.Add(New Msg_Action() With {.Style = eMsgStyle.WarningMsg, .Type = r.Type, .Message = r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                Return ret
            End If


            ' The finished user is the first record's HZ_InspectedBy and the finished time is the
            ' current UTC time, even when the records were inspected by several users.
            r = Await SetInspectionHeaderCompleteForWeekOfYearAndZone(Records(0).HZ_Year, CInt(Records(0).HZ_WeekOfYear), Records(0).HZ_Site, Records(0).HZ_Zone, Records(0).HZ_InspectedBy)
            If Not r.IsValid Then
                ret.Add(New Msg_Action() With {.Style = eMsgStyle.WarningMsg, .Type = r.Type, .Message = r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                Return ret
            End If
        End If


        ' The success message is added only when no message has been added at this point. The
        ' message still uses the warning style, but its Type is Valid.
        If ret.Count = 0 Then
            ret.Add(New Msg_Action() With {.Style = eMsgStyle.WarningMsg, .Type = eRetval.Valid, .Message = "Zone Was Inspected Successfully", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        Else
            ret.Add(New Msg_Action() With {.Style = eMsgStyle.WarningMsg, .Type = eRetval.Warning, .Message = "Zone Was Inspected With Warnings.", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        End If


        Return ret

    End Function

    ''' <summary>
    ''' Site and zone are upper-cased before the header call, so the header lookup matches on the
    ''' upper-case zone. That call, and the CInt conversion of the week inside it, run outside the
    ''' Try. A week value that cannot convert to Integer therefore throws to the caller instead of
    ''' returning an Error.
    ''' </summary>
    Private Async Function CreateInspectionRecord_SingleUnit_ForWeekOfYear(result As HZP_SELRIZA_Inspection_Results) As Task(Of cRetval)

        '-----------------------------------------------------------------------------------------------------------------
        '   CREATE THE ZONE HEADER RECORD - If required
        '-----------------------------------------------------------------------------------------------------------------
        r = Await CreateInspectionHeaderRecord_ForWeekOfYearAndSiteZone(result.HZ_Year, CInt(result.HZ_WeekOfYear), result.HZ_Site?.ToUpper, result.HZ_Zone?.ToUpper, result.HZ_InspectedBy)
        ' A failed header step is passed back unchanged, so no unit row is written unless the
        ' header step succeeded.
        If Not r.IsValid Then Return r

        Try

            Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)()

            ' An existing row is matched by unit, week and year. Saving the same unit twice in a
            ' week updates that row instead of adding a second one.
            Dim record As HZP_SELRIZA_Inspection_Results = Await storeManager.Inspection_ResultsStore.GetUnitRecord(result.HZ_Unit, CInt(result.HZ_WeekOfYear), result.HZ_Year)

            ' The fetched row only decides between insert and update. The update writes the
            ' incoming result object, not the fetched one.
            If record Is Nothing Then

                '-----------------------------------------------------------------------------------------------------------------
                '   ADD THE ZONE INSPECTION RECORD
                '-----------------------------------------------------------------------------------------------------------------
                Await storeManager.Inspection_ResultsStore.InsertAsync(result)

            Else

                Await storeManager.Inspection_ResultsStore.UpdateAsync(result)

            End If

            Return New cRetval(eRetval.Valid)


        Catch ex As Exception
            ' Any store exception becomes an Error result that carries the exception text, which
            ' RecordInspection then shows as a warning message.
            Return New cRetval(eRetval.Error, "Exception within 'frmInspectZone.CreateInspectionRecord_SingleUnit_ForWeekOfYear()'. Ex = " & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Does nothing when the zone already has a header for the week, so the first caller's start
    ''' user and start date are kept. Zone, week and year are used for the lookup; site and zone are
    ''' stored upper-cased on a new row.
    ''' </summary>
    Private Async Function CreateInspectionHeaderRecord_ForWeekOfYearAndSiteZone(ByVal Year As String, ByVal WeekOfYear As Integer, ByVal Site As String, ByVal Zone As String, UserID As String) As Task(Of cRetval)

        Try
            Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)()


            Dim record As HZP_SELRIZA_Inspection_Results_Header = Await storeManager.Inspection_Results_HeaderStore.GetZoneRecord(Zone, WeekOfYear, Year)

            If record Is Nothing Then

                '-----------------------------------------------------------------------------------------------------------------
                '   CREATE A NEW RECORD
                '-----------------------------------------------------------------------------------------------------------------
                Dim tempZone As New HZP_SELRIZA_Inspection_Results_Header With {.HZ_Zone = Zone?.ToUpper(),
                                                                             .HZ_Site = Site?.ToUpper(),
                                                                             .HZ_Year = Year,
                                                                             .HZ_WeekOfYear = WeekOfYear,
                                                                             .HZ_StartedUser = UserID,
                                                                             .HZ_StartedDate = DateTime.UtcNow}


                '-----------------------------------------------------------------------------------------------------------------
                '   INSERT RECORD INTO INSPECTION HEADER TABLE
                '-----------------------------------------------------------------------------------------------------------------
                Await storeManager.Inspection_Results_HeaderStore.InsertAsync(tempZone)
            End If


            ' Valid is returned both when a row was inserted and when one already existed, so
            ' callers cannot tell the two cases apart.
            Return New cRetval(eRetval.Valid)

        Catch ex As Exception
            Return New cRetval(eRetval.Error, "Exception within 'frmInspectZone.CreateInspectionHeaderRecord_ForWeekOfYearAndSiteZone()'. Ex = " & ex.Message)

        End Try

    End Function


    ''' <summary>
    ''' The header is looked up by zone, week and year. If GetZoneRecord returns Nothing, the
    ''' assignment below throws and the Catch turns that into an Error result. Callers therefore
    ''' create the header first.
    ''' </summary>
    Private Async Function SetInspectionHeaderCompleteForWeekOfYearAndZone(ByVal Year As String, ByVal WeekOfYear As Integer, ByVal Site As String, ByVal Zone As String, UserID As String) As Task(Of cRetval)

        Try
            Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)()


            Dim tempZone As HZP_SELRIZA_Inspection_Results_Header = Await storeManager.Inspection_Results_HeaderStore.GetZoneRecord(Zone, WeekOfYear, Year)

            ' Calling this again overwrites any earlier finished date and user with the latest
            ' values.
            tempZone.HZ_FinishedDate = DateTime.UtcNow
            tempZone.HZ_FinishedUser = UserID

            '-----------------------------------------------------------------------------------------------------------------
            '   UPDATE RECORD IN INSPECTION HEADER TABLE
            '-----------------------------------------------------------------------------------------------------------------
            Await storeManager.Inspection_Results_HeaderStore.UpdateAsync(tempZone)


            Return New cRetval(eRetval.Valid)

        Catch ex As Exception
            Return New cRetval(eRetval.Error, "Exception within 'frmInspectZone.SetInspectionHeaderCompleteForWeekOfYearAndZone()'. Ex = " & ex.Message)

        End Try

    End Function


    ''' <summary>
    ''' Removes the given results row through the store. Any exception comes back as an Error result
    ''' instead of being thrown.
    ''' </summary>
    Private Async Function DeleteInspectionRecordForUnitForWeekOfYear(ByVal record As HZP_SELRIZA_Inspection_Results) As Task(Of cRetval)

        Try

            '-----------------------------------------------------------------------------------------------------------------
            '   DELETE INSPECTION RECORD
            '-----------------------------------------------------------------------------------------------------------------
            Await DependencyService.Get(Of IStoreManager)().Inspection_ResultsStore.RemoveAsync(record)


            Return New cRetval(eRetval.Valid)


        Catch ex As Exception
            Return New cRetval(eRetval.Error, "Exception within 'frmInspectZone.DeleteInspectionRecordForUnitForWeekOfYear()'. Ex = " & ex.Message)

        End Try

    End Function


#End Region


End Class
