' Moves storage units from their current zone to a target site and zone, one unit at a time.
' MoveUnits loops over the requested units and calls the shared MoveUnitAsync for each one. It
' keeps only the messages that are not Valid, then appends a summary message. For each unit,
' MoveUnitAsync runs a fixed chain of steps: an allowance check, the database move, a history
' record, an optional empty-unit reset, and ageing. Each step writes its result into the shared
' mRetVal.r, and the next step overwrites it. TrackingID_SetDateReceivedIfNotSetAlready stands
' apart and stamps received dates on a unit's tracking IDs through the IStoreManager resolved from
' DependencyService.
Imports HazMat.DataObjects.HelperObjects
Imports HazMat.DataObjects
Imports HazMat.DataStore.Abstractions
Imports Xamarin.Forms

Public Class Move_Units

#Region "Routines"
    ''' <summary>
    ''' When every unit succeeds, the returned list holds exactly one Valid message. Otherwise it
    ''' holds the per-unit messages followed by a FinishedWithWarning summary. For example, with
    ''' three units where the second returns FinishedWithWarning, the third is never attempted and
    ''' the list is [that warning, summary].
    ''' </summary>
    Public Async Function MoveUnits(ByVal MoveUnitsObject As MoveUnitObject, ByVal user As HZT_Users) As Task(Of List(Of Msg_Action))
        Dim DebugDetail As String = ""
        Dim Msgs As New List(Of Msg_Action)
        FENDELIOModelClass.LogController = "MoveUnits"
        FENDELIOModelClass.ControllerMethod = "POST"
        ' Every unit in the batch goes to the same site and zone taken from ToZoneObject, whatever
        ' site each unit came from.
        Dim ToZoneObject As HZP_Zone = MoveUnitsObject.ToZoneObject
        For Each Mvmt_XREF As Storage_Xref_Waste In MoveUnitsObject.movedUnits
            Dim msg As Msg_Action = Await MoveUnitAsync(Mvmt_XREF, ToZoneObject.HZ_Site, ToZoneObject.HZ_Zone, MoveUnitsObject.GPS, MoveUnitsObject.gbDisposalRouteCheck, MoveUnitsObject.gbUnitIsClean, MoveUnitsObject.gbUnitIsEmpty, MoveUnitsObject.PARAM_ResetEmptyUnits, MoveUnitsObject.PARAM_StartComplianceClockIfResetting)
            ' Valid results are discarded, so an empty Msgs after the loop means every unit moved.
            If msg.Type <> eReturnType.Valid Then Msgs.Add(msg)
            ' Error and Warning results are recorded but the loop continues. Only
            ' FinishedWithWarning, returned by MoveUnitAsync for a failed database move or a
            ' caught exception, stops the remaining units.
            If msg.Type = eReturnType.FinishedWithWarning Then
                Exit For
            End If
        Next

        If Msgs.Count = 0 Then
            Msgs.Add(New Msg_Action With {.Style = eStyle.Success, .Type = eReturnType.Valid, .Message = "All Containers moved successfully", .Instruction = ""})
        Else
            Msgs.Add(New Msg_Action With {.Style = eStyle.Success, .Type = eReturnType.FinishedWithWarning, .Message = "Some Containers may not have been moved.", .Instruction = ""})
        End If
        Return Msgs
    End Function
#End Region

#Region "Sub-Routines"
    ''' <summary>
    ''' Returns at the first failing step, so later steps never run. A failure after the database
    ''' move at StorageUnit_Move therefore leaves the unit moved but without the later history,
    ''' reset or age updates.
    ''' </summary>
    Public Shared Async Function MoveUnitAsync(ByVal Unit As Storage_Xref_Waste, ByVal Site As String, ByVal Zone As String, ByVal GPS As String, Optional ByVal PerformDisposalCheck As Boolean = False, Optional ByVal PerformIsCleanCheck As Boolean = False, Optional ByVal PerformIsEmptyCheck As Boolean = False, Optional ByVal ResetUnitIfEmpty As Boolean = False, Optional ByVal StartComplianceClockIfResetting As Boolean = False) As Task(Of Msg_Action)
        Try
            Dim strDebugDetail As String = ""
            ' The zone comparison ignores case and surrounding spaces, and the site is not
            ' compared. A unit already in the target zone skips the allowance check but still goes
            ' through the move, history and ageing steps.
            If Unit.HZ_Zone.ToUpper.Trim = Zone.ToUpper.Trim Then
                'Am I Pointlessly moving the unit to its own Zone? Maybe.
            Else : mRetVal.r = IsAllowedAtTargetSiteZone(cEnums.eTypeOfTrackedItem.StorageUnit, True, True, PerformDisposalCheck, False, False, PerformIsCleanCheck, PerformIsEmptyCheck, "", "", Unit.HZ_Unit, "", "", "", Site, "", Site, Zone)
                ' An error from the check becomes an Error-style message. An Invalid result
                ' becomes a Warning-style message with "Operation cannot be performed." prefixed.
                If mRetVal.r.IsError Then Return New Msg_Action With {.Style = eStyle.Error, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .ErrorTargetID = Unit.HZ_Unit, .Instruction = ""}
                If mRetVal.r.IsInvalid Then Return New Msg_Action With {.Style = eStyle.Warning, .ErrorTargetID = Unit.HZ_Unit, .Type = mRetVal.r.Type, .Message = mRetVal.r.PrefixWith("Operation cannot be performed." & vbCrLf).Message, .Instruction = ""}
            End If

            If Await SQLs.Update.StorageUnit_Move(Unit.HZ_Unit, Site, Zone, "", GPS) = False Then
                Return New Msg_Action With {.Style = eStyle.Warning, .ErrorTargetID = Unit.HZ_Unit, .Type = eReturnType.FinishedWithWarning, .Message = $"Unable to Move Unit {Unit.HZ_Unit}.", .Instruction = ""}
            End If
            ' Unit.HZ_Zone is read here as the origin zone for both the debug text and the history
            ' record, and Zone as the destination.
            strDebugDetail = $"Container ({Unit.HZ_Unit}) moved from Zone ({Unit.HZ_Zone}) to Zone ({Zone})."
            mRetVal.r = Await cAuditing.cSystemHistory.RecordStorageUnitMovedBetweenZones(Unit.HZ_Unit, Site, Unit.HZ_Zone, Zone, strDebugDetail)
            If Not mRetVal.r.IsValid Then Return New Msg_Action With {.Style = eStyle.Error, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .ErrorTargetID = Unit.HZ_Unit, .Instruction = ""}

            Dim OpenContainer As Boolean = False
            If ResetUnitIfEmpty = True Then
                mRetVal.r = cUnit.IsEmpty(Unit.HZ_Unit)
                If mRetVal.r.IsError Then Return New Msg_Action With {.Style = eStyle.Error, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .ErrorTargetID = Unit.HZ_Unit, .Instruction = ""}
                ' OpenContainer becomes True only when IsEmpty reports Valid. A non-empty unit
                ' leaves it False and is not treated as a failure.
                OpenContainer = mRetVal.r.IsValid
            End If

            ' The reset branch runs only when a reset was requested and the unit is empty.
            If ResetUnitIfEmpty = True AndAlso OpenContainer = True Then
                mRetVal.r = Await cUnit.Storage_Unit_SetClean(Unit.HZ_Unit, True)
                If Not mRetVal.r.IsValid Then Return New Msg_Action With {.Style = eStyle.Error, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .ErrorTargetID = Unit.HZ_Unit, .Instruction = ""}

                strDebugDetail = $"The empty Container ({Unit.HZ_Unit}) has been reset/cleaned as part of the Move operation."
                mRetVal.r = Await cAuditing.cSystemHistory.RecordStorageUnitCleaned(Site, Unit.HZ_Unit, strDebugDetail)
                If Not mRetVal.r.IsValid Then Return New Msg_Action With {.Style = eStyle.Error, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .ErrorTargetID = Unit.HZ_Unit, .Instruction = ""}

                ' In the reset branch the age is set only when this flag is True, so a reset unit
                ' without the flag keeps its previous age. Every other unit gets SetAgeForUnit in
                ' the Else branch below.
                If StartComplianceClockIfResetting Then
                    mRetVal.r = Await HazMatDLL.SubRoutines.HZ5024.SetAgeForUnit(Unit.HZ_Unit, Site, Zone, Nothing, Nothing, True, Nothing)
                    If mRetVal.r.IsValid Then
                        'ok
                    Else : Return New Msg_Action With {.Style = eStyle.Error, .ErrorTargetID = Unit.HZ_Unit, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = ""}
                    End If
                End If
            Else
                mRetVal.r = Await HazMatDLL.SubRoutines.HZ5024.SetAgeForUnit(Unit.HZ_Unit, Site, Zone, Nothing, Nothing, True, Nothing)
                If Not mRetVal.r.IsValid Then Return New Msg_Action With {.Style = eStyle.Error, .ErrorTargetID = Unit.HZ_Unit, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = ""}
            End If

            'I don't need to call 'Additional-Required-POPs' here because moving from one Zone to another either,
            '1) requires the same POPs to be satisfied and therefore would nto require re-starting
            'or
            '2) starts a different process, and would therefore require POPs unrelated to the watched process.
            Return New Msg_Action With {.Style = eStyle.Success, .ErrorTargetID = Unit.HZ_Unit, .Type = eReturnType.Valid, .Message = "Container moved successfully", .Instruction = ""}

        Catch ex As Exception
            ' FinishedWithWarning is used here so that MoveUnits stops processing the rest of the
            ' batch after an exception.
            Return New Msg_Action With {.Style = eStyle.Error, .Type = eReturnType.FinishedWithWarning, .Message = "Exception within Move_Units.MoveUnitAsync(). Ex = " & ex.Message, .ErrorTargetID = Unit.HZ_Unit, .Instruction = ""}
        End Try
    End Function

    ''' <summary>
    ''' Sets both received dates to the current UTC time on each tracking ID the store query returns
    ''' for this unit, and saves them one by one. An empty result still returns Valid. If a later
    ''' save fails, the IDs already saved stay updated.
    ''' </summary>
    Public Async Function TrackingID_SetDateReceivedIfNotSetAlready(ByVal UnitID As String) As Task(Of cRetval)
        Try
            Dim TheseTrackingIDs As New List(Of HZP_TrackingID)
            Dim mStoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()

            TheseTrackingIDs = Await mStoreManager.TrackingidStore.GetTrackingIDWhereReceivedIfNotSetAlready(False, UnitID)
            For T_Index As Integer = 0 To TheseTrackingIDs.Count - 1
                TheseTrackingIDs(T_Index).HZ_OriginalDateReceived = DateTime.UtcNow
                TheseTrackingIDs(T_Index).HZ_CurrentDateReceived = DateTime.UtcNow
                Await mStoreManager.TrackingidStore.UpdateAsync(TheseTrackingIDs(T_Index))
            Next
            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            Return New cRetval(eRetval.Error, "Exception within 'frmHZ1006_A.TrackingID_SetDateReceivedIfNotSetAlready()'. Ex = " & ex.Message)
        End Try
    End Function
#End Region

End Class
