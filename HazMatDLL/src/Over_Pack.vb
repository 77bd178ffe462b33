' Packs units into a target container unit, or takes them out, for the user's site and returns
' messages for the screen. The target's zone is read first. Each added unit then has its zone
' resolved, falling back to a move, and is attached to the target. Each removed unit then goes
' through the same steps and is detached. The first failure returns its message at once, and work
' already done for earlier units is not undone here.
Imports HazMat
Imports HazMat.DataObjects.HelperObjects

Public Class Over_Pack
    Public Async Function PackUnits(PackUnitsObject As DataObjects.OverpackObject, user As DataObjects.HZT_Users) As Task(Of List(Of Msg_Action))

        Dim msg_action As Msg_Action
        Dim msg_list As New List(Of Msg_Action)

        ' The log controller and method are set on FENDELIOModelClass before any database call in
        ' this method.
        FENDELIOModelClass.LogController = "PackUnits"
        FENDELIOModelClass.ControllerMethod = "POST"
        Dim v As Object = Nothing
        ' The target unit's zone is written into v, and every later call uses v as the zone. If
        ' this lookup fails, no unit is touched.
        mRetVal.r = cUnit.GetStringField(PackUnitsObject.IntoUnit, cUnit.eHZT_Storage_Units.HZ_Zone, v, SQLs.eStorageUnits.HZP_Storage_Units)
        If Not mRetVal.r.IsValid Then
            msg_list.Add(New Msg_Action With {.Style = 5, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
            Return msg_list
        End If
        For Each u As DataObjects.Storage_Xref_Waste In PackUnitsObject.packedUnitsAdded
            ' The unit must be unshipped, with any fill and quantity status, and its zone must
            ' resolve to v or be updatable to it.
            mRetVal.r = Await cUnit.ExistsOrCanResolveZoneAsync(u.HZ_Unit, user.HZ_Site, v, cEnums.eShipStatus.Unshipped, cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, Nothing, False, cUnit.eDefaultSelection.UpdateZone, False)

            If Not mRetVal.r.IsValid Then

                'can't resolve zone project to parent location
                msg_action = Await Move_Units.MoveUnitAsync(u, user.HZ_Site, v, PackUnitsObject.GPS, False, False, False, False, False)

                ' Only an Information result from the move lets this unit continue to be attached.
                ' Any other result ends the whole request.
                If Not msg_action.Type = DataObjects.eEventType.Information Then

                    msg_list.Add(msg_action)

                    Return msg_list

                End If

            End If

            mRetVal.r = Await cUnit.UnitsInUnits.AddToParentAsync(user.HZ_Site, v, u.HZ_Unit, PackUnitsObject.IntoUnit)

            If Not mRetVal.r.IsValid Then

                msg_list.Add(New Msg_Action With {.Style = 5, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})

                Return msg_list

            End If
        Next

        ' Removals run only after every addition in the first loop has succeeded.
        For Each u As DataObjects.Storage_Xref_Waste In PackUnitsObject.packedUnitsRemoved
            mRetVal.r = Await cUnit.ExistsOrCanResolveZoneAsync(u.HZ_Unit, user.HZ_Site, v, cEnums.eShipStatus.Unshipped, cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, Nothing, False, cUnit.eDefaultSelection.UpdateZone, False)

            If Not mRetVal.r.IsValid Then

                Dim msg As Msg_Action = Await Move_Units.MoveUnitAsync(u, user.HZ_Site, v, PackUnitsObject.GPS, False, False, False, False, False)
                'can't resolve zone project to parent location
                If Not msg.Type = DataObjects.eEventType.Information Then
                    msg_list.Add(msg)
                    Return msg_list
                End If

            End If

            mRetVal.r = Await cUnit.UnitsInUnits.RemoveFromParent(user.HZ_Site, v, u.HZ_Unit, PackUnitsObject.IntoUnit)

            If Not mRetVal.r.IsValid Then

                msg_list.Add(New Msg_Action With {.Style = 5, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                Return msg_list

            End If
        Next

        ' Every failure above returns early, so reaching this point means both lists were fully
        ' processed.
        If msg_list.Count = 0 Then
            msg_list.Add(New Msg_Action With {.Style = 5, .Type = DataObjects.eEventType.Information, .Message = "All Units Packed Successfully", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        Else
            msg_list.Add(New Msg_Action With {.Style = 5, .Type = DataObjects.eEventType.Warning, .Message = "Some Units May Not have been Packed.", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        End If

        Return msg_list
    End Function
End Class
