' Receives storage containers back onto a site and archives containers that were shipped more than
' a day ago. Receive_Back checks the request and then either creates a new container (auto-create)
' or brings an existing one back. Before looking up an existing one, it calls
' MoveUnitToHistoryIfShippedAsync, so any unit shipped over a day ago is first moved to history
' and is then restored from there. Receive_Back also records the receive run, the received-unit
' rows and a system-history entry. It reports every result as a list of Msg_Action messages rather
' than by throwing. Both methods pass status between calls through the shared retVal.
Imports System.Threading.Tasks
Imports HazMat.DataObjects
Imports System.Collections.Generic
Imports HazMatDLL.cUnit
Imports HazMat.DataStore.Abstractions
Imports Xamarin.Forms
Imports HazMat.Utils

Public Class Receive_Units
    ''' <summary>
    ''' Resolved once through the Xamarin.Forms DependencyService when the class is first used, and
    ''' shared by every instance. It is the source of the storage-unit lookup in
    ''' MoveUnitToHistoryIfShippedAsync.
    ''' </summary>
    Shared storeManager As IStoreManager = DependencyService.[Get](Of IStoreManager)()

    ''' <summary>
    ''' Archives a unit only when it is marked shipped and the ship time is at least one day old. It
    ''' returns Valid both when it archives the unit and when it has nothing to do, so callers treat
    ''' anything other than Valid as a failure.
    ''' </summary>
    Public Async Function MoveUnitToHistoryIfShippedAsync(Unit As String) As Task(Of cRetval)

        ' Asks only whether the unit exists with a Shipped status. Any fill and quantity status
        ' counts.
        retVal = Await ExistsAsync(Unit, Nothing, Nothing, cEnums.eShipStatus.Shipped, cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, Nothing, False, Nothing, Nothing, True, True)
        If retVal.IsError Then
            Return retVal
        End If

        ' Invalid means the unit is not found as shipped. That is not an error here, and nothing
        ' needs archiving.
        If retVal.IsInvalid Then
            Return New cRetval(eRetval.Valid)
        End If

        Dim su As HZP_Storage_Units = Nothing

        ' Only the first matching storage-unit record is used to read the ship date.
        Dim sus As IEnumerable(Of HazMat.DataObjects.HZP_Storage_Units) = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, True)

        su = sus.FirstOrDefault()

        If retVal.IsError Then
            Return retVal
        End If

        'we need to double check the date shipped. if past one day we need to actually move it to history
        If CDate(su.HZ_DateTimeShipped).AddDays(1) > Date.Now Then
            ' Example: a unit shipped at 10:00 on one day, checked at 09:00 the next day, has a
            ' cutoff of 10:00 that day, which is still later than now. It stays in the master
            ' tables. From 10:00 on, it is moved.
            Return New cRetval(eRetval.Valid)
        End If

        ' Archives by unit ID. It moves the unit and its tracked items to history and removes them
        ' from the master tables.
        retVal = Await MoveUnitsAndContentsToHistoryAsync(cEnums.eArchiveMethod.ByUnitID, Unit, cEnums.eArchiveAction_Units.MoveToHistoryAndRemoveMaster_AllUnitTypes, cEnums.eArchiveAction_TrackedItems.MoveToHistoryAndRemoveMaster, False, False, True)
        If Not retVal.IsValid Then
            Return retVal
        End If

        Return New cRetval(eRetval.Valid)

    End Function

    ''' <summary>
    ''' Receives one container back into receiveObject.zoneToReceiveTo for the user's site and
    ''' returns the messages to show. Each validation or database failure returns at once with a
    ''' single error message. A successful run ends with one closing message, so the list is never
    ''' empty. When calledFromReceiveBack is False, the receive-run defaulting, the contractor check
    ''' and all receive-run table writes are skipped.
    ''' </summary>
    Public Async Function Receive_Back(ByVal receiveObject As HazMat.DataObjects.ReceiveObject, user As HazMat.DataObjects.HZT_Users, Optional ByVal calledFromReceiveBack As Boolean = True) As Task(Of List(Of HazMat.DataObjects.HelperObjects.Msg_Action))


        Dim sPhotoRefGuid As String = ""

        Dim msgActions = New List(Of HelperObjects.Msg_Action)

        Try

            ' Sets these shared logging values before any database work in this method.
            FENDELIOModelClass.LogController = "Receive_Units"
            FENDELIOModelClass.ControllerMethod = "POST"


            ' The zone is needed on every path: for creation, restore, the history entry and the
            ' final message. So it is checked before anything else.
            If receiveObject.zoneToReceiveTo Is Nothing Then
                msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                               {.Style = cEnums.eStyle.MsgBox,
                                .Type = cEnums.eMessageTypes.ErrorMsg,
                                .Message = String.Format("The Zone to receive back to has not been specified.", "")})
                Return msgActions

            Else

                If calledFromReceiveBack Then


                    If receiveObject.currentReceiveRun = "" Then
                        ' A run ID is made from "REPLACE" followed by the current tick count.
                        ' Later calls that reuse the same receiveObject therefore share one run.
                        receiveObject.currentReceiveRun = "REPLACE" & Date.Now.Ticks
                    End If

                    If receiveObject.contractor Is Nothing OrElse String.IsNullOrWhiteSpace(receiveObject.contractor.HZ_BusinessCard) Then
                        msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                        {.Style = cEnums.eStyle.MsgBox,
                                         .Type = cEnums.eMessageTypes.ErrorMsg,
                                         .Message = String.Format("Please select the Contractor.", "")})
                        Return msgActions
                    End If

                End If

                ' Without auto-create, the caller must supply the container ID.
                If Not (receiveObject.gbUnitAutoCreateFlag) Then
                    If receiveObject.storageUnit Is Nothing OrElse String.IsNullOrWhiteSpace(receiveObject.storageUnit) Then

                        msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                       {.Style = cEnums.eStyle.MsgBox,
                                        .Type = cEnums.eMessageTypes.ErrorMsg,
                                        .Message = String.Format("Please specify the ID of the Container to receive back.", "")})
                        Return msgActions
                    End If
                End If


                If receiveObject.gbUnitAutoCreateFlag Then

                    ' In auto-create mode, any ID the caller typed is discarded. A new one is
                    ' issued only for a normal receive, which has an empty reason code. With a
                    ' reason code, storageUnit stays empty, so the existence check and the
                    ' creation below are both skipped.
                    receiveObject.storageUnit = ""

                    If receiveObject.ReasonCode.HZ_ReasonCode = "" Then

                        ' The next ID depends on the unit type. The ID is stored back into
                        ' receiveObject before retVal is checked.
                        Dim IDResult = Await cClientNextIDs.NextStorageUnitID(receiveObject.storageUnit, receiveObject.storageUnitType.HZ_UnitType)

                        receiveObject.storageUnit = IDResult.NextID
                        retVal = IDResult.retval

                        If Not retVal.IsValid Then
                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                           {.Style = cEnums.eStyle.MsgBox,
                                            .Type = retVal.Type,
                                            .Message = retVal.Message})
                            Return msgActions
                        End If
                    End If

                End If

                ' The auto-create branch makes a new unit. The Else branch brings an existing or
                ' archived unit back.
                If (receiveObject.gbUnitAutoCreateFlag = True) Then

                    ' An ID that is already in use blocks creation, whether that unit is on site
                    ' or already shipped.
                    If receiveObject.storageUnit <> "" Then
                        Dim unitExists As Boolean = False

                        ' Looks for the ID as an unshipped unit on the user's site.
                        retVal = Await cUnit.ExistsAsync(receiveObject.storageUnit, user.HZ_Site, Nothing, cEnums.eShipStatus.Unshipped, cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, Nothing, False, Nothing, Nothing, False, False)

                        If retVal.IsValid Then
                            unitExists = True
                        Else
                            unitExists = False
                        End If

                        Dim unitShipped As Boolean
                        If unitExists Then

                            unitShipped = False

                            ' Checked with Date.MinValue. Either outcome of this check ends the
                            ' transaction below; only the message differs.
                            retVal = cUnit.IsShipped(receiveObject.storageUnit, Date.MinValue)
                            If retVal.IsValid Then
                                unitShipped = True
                            Else
                                unitShipped = False
                            End If

                            'We dont want to move things back in

                            If unitShipped Then
                                msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                         {.Style = cEnums.eStyle.MsgBox,
                          .Type = cEnums.eMessageTypes.ErrorMsg,
                          .Message = String.Format("Storage Container {0} has already been through the system and has been shipped so cannot be received. Transaction cancelled.", receiveObject.storageUnit)})
                                Return msgActions
                            End If

                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                            {.Style = cEnums.eStyle.MsgBox,
                                             .Type = cEnums.eMessageTypes.ErrorMsg,
                                             .Message = String.Format("Storage Container {0} is already in the system so cannot be received. Transaction cancelled.", receiveObject.storageUnit)})
                            Return msgActions
                        End If

                    End If


                    'Exists no so create it here!!
                    If receiveObject.ReasonCode.HZ_ReasonCode = "" Then


                        ' Creation is also limited to a blank reason code, which matches the ID
                        ' issue above. A rejected receive adds no unit.
                        Dim success = Await HazMatDLL.SQLs.Insert.StorageUnit_CreateEntryInStorageUnitTable(receiveObject.storageUnit, user.HZ_Site, receiveObject.zoneToReceiveTo.HZ_Zone,
                                                                                                            receiveObject.storageUnitType.HZ_UnitType, receiveObject.storageUnitType.HZ_Tare, receiveObject.storageUnitType.HZ_TareUOM, receiveObject.storageUnitType.HZ_PercentLoadLimit,
                                                                                                            receiveObject.storageUnitType.HZ_CleaningNeeded, "Y", "", "", True, False, False, True, receiveObject.Reference, receiveObject.storageUnitType.HZ_DefaultStatus, "", "", "", "", "", receiveObject.GPS)

                        ' Success needs no action. Only a failure adds a message and returns.
                        If success Then
                        Else
                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                                       {.Style = cEnums.eStyle.MsgBox,
                                                        .Type = cEnums.eMessageTypes.ErrorMsg,
                                                        .Message = String.Format("Storage Container Could Not be created ", receiveObject.storageUnit)})
                            Return msgActions
                        End If

                    End If

                Else

                    'Error checking here

                    retVal = Await MoveUnitToHistoryIfShippedAsync(receiveObject.storageUnit)

                    If Not retVal.IsValid Then
                        msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                         {.Style = cEnums.eStyle.MsgBox,
                          .Type = retVal.Type,
                          .Message = retVal.Message})
                        Return msgActions
                    End If

                    ' Looks for the unit in the master tables with any ship status.
                    retVal = Await cUnit.ExistsAsync(receiveObject.storageUnit, Nothing, Nothing, cEnums.eShipStatus.Any, cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, Nothing, False, Nothing, Nothing, False, True)

                    If retVal.IsError Then

                        msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                                       {.Style = cEnums.eStyle.MsgBox,
                                                        .Type = retVal.Type,
                                                        .Message = retVal.Message})
                        Return msgActions

                    ElseIf retVal.IsValid Then

                        'Check Just in Case this was shipped less than a day ago
                        retVal = Await cUnit.ExistsAsync(receiveObject.storageUnit, Nothing, Nothing, cEnums.eShipStatus.Shipped, cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, Nothing, False, Nothing, Nothing, False, True)

                        If retVal.IsError Then

                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                                           {.Style = cEnums.eStyle.MsgBox,
                                                            .Type = retVal.Type,
                                                            .Message = retVal.Message})

                        ElseIf retVal.IsValid Then

                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                            {.Style = cEnums.eStyle.MsgBox,
                            .Type = cEnums.eMessageTypes.ErrorMsg,
                            .Message = "Cannot receive this unit back into the system because it was shipped less than 1 day ago."})

                        Else

                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                                         {.Style = cEnums.eStyle.MsgBox,
                                                          .Type = retVal.Type,
                                                          .Message = "Cannot receive this unit back because it is already on site."})

                        End If

                        ' Every case where the unit is still in the master tables ends here
                        ' without receiving it, whichever of the three messages was added.
                        Return msgActions


                    Else

                        'This unit is not anywhere in the database now, so we will need to move it back in from history
                        retVal = Await cUnit.ExistsInHistoryAsync(receiveObject.storageUnit)

                        If retVal.IsError Then

                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                                           {.Style = cEnums.eStyle.MsgBox,
                                                            .Type = retVal.Type,
                                                            .Message = retVal.Message})
                            Return msgActions

                        End If


                        ' Invalid means no history exists, so there is nothing to restore.
                        If retVal.IsInvalid Then

                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                                           {.Style = cEnums.eStyle.MsgBox,
                                                            .Type = retVal.Type,
                                                            .Message = "Cannot receive back this unit.  No history was found."})
                            Return msgActions

                        End If


                        Dim success As Boolean

                        ' Restores the archived unit into the user's site and the chosen zone,
                        ' with the unit type's default status.
                        success = Await HazMatDLL.SQLs.Update.StorageUnit_ReceiveBack(receiveObject.storageUnit, user.HZ_Site, receiveObject.zoneToReceiveTo.HZ_Zone,
                                                                              receiveObject.storageUnitType.HZ_DefaultStatus)

                        If success = False Then

                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                                           {.Style = cEnums.eStyle.MsgBox,
                                                            .Type = cEnums.eMessageTypes.ErrorMsg,
                                                            .Message = "Cannot receive back this unit.  Error ReceivingBack"})
                            Return msgActions

                        End If


                    End If

                End If


                'Now set the receive run table and update the receive unit table
                'first set up the run table

                If calledFromReceiveBack Then


                    ' The run's master row is inserted only on the first transaction of the run.
                    ' The flag is then cleared on the shared receiveObject, so later containers in
                    ' the same run only add unit rows and increment that master row.
                    If receiveObject.bFirstTransaction Then

                        Dim rm As New List(Of HZP_Received_Unit_Master)

                        ' Must exist before the increments below, which find the row by
                        ' currentReceiveRun.
                        Dim success = Await HazMatDLL.SQLs.Insert.ReceivedUnitMaster_Insert(receiveObject.contractor.HZ_BusinessCard, 0, 0, receiveObject.currentReceiveRun)

                        If success = False Then

                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                           {.Style = cEnums.eStyle.MsgBox,
                                            .Type = retVal.Type,
                                            .Message = "Cannot receive back this unit.  Error ReceivingBack"})
                            Return msgActions

                        End If

                        receiveObject.bFirstTransaction = False

                    End If

                    'now update the receive units table

                    Dim succes = Await HazMatDLL.SQLs.Insert.ReceivedUnits_Insert(receiveObject.currentReceiveRun, receiveObject.storageUnitType.HZ_UnitType,
                                                                                  receiveObject.storageUnit, receiveObject.iQuantity, receiveObject.ReasonCode.HZ_ReasonCode,
                                                                                  receiveObject.Reference)

                    If succes = False Then

                        msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                       {.Style = cEnums.eStyle.MsgBox,
                                        .Type = retVal.Type,
                                        .Message = "Cannot receive back this unit.  Error ReceivingBack"})
                        Return msgActions

                    End If


                    'Now update the run table
                    If receiveObject.ReasonCode.HZ_ReasonCode = "" Then


                        If Not (Await SQLs.Update.ReceivedUnitMaster_Increment(receiveObject.currentReceiveRun,
                                                                            SQLs.Update.RejectStatus.Accepted, 1) = True) Then

                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                                               {.Style = cEnums.eStyle.MsgBox,
                                                                .Type = retVal.Type,
                                                                .Message = "Cannot receive back this unit.  Error ReceivingBack"})

                            Return msgActions
                        End If

                    Else

                        ' A rejected receive adds the quantity rejected to the rejected count.
                        If Not (Await SQLs.Update.ReceivedUnitMaster_Increment(receiveObject.currentReceiveRun,
                                                                               SQLs.Update.RejectStatus.Rejected, receiveObject.iQuantity)) Then

                            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                             {.Style = cEnums.eStyle.MsgBox,
                              .Type = retVal.Type,
                              .Message = "Cannot receive back this unit.  Error ReceivingBack"})
                            Return msgActions

                        End If

                    End If

                End If


                ' The system-history entry is written only for an accepted receive, meaning a
                ' blank reason code.
                If receiveObject.ReasonCode.HZ_ReasonCode = "" Then

                    Dim sActivityCode As String = "11"

                    Dim ret = Await HazMatDLL.SQLs.Insert.SystemActivity_CreateEntryInSystemHistoryTable(sActivityCode, "", "", receiveObject.zoneToReceiveTo.HZ_Zone, receiveObject.storageUnit, user.HZ_Site, "")

                    ' Unlike the earlier steps, a failed history write does not stop the receive.
                    ' It adds a message with type None and continues.
                    If ret = False Then

                        msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                           {.Style = cEnums.eStyle.MsgBox,
                                            .Type = cEnums.eMessageTypes.None,
                                            .Message = String.Format("Error writing to the System History table (Activity Code {0}).", sActivityCode),
                                            .UnitIDs = receiveObject.storageUnit, .TrackingIDs = ""})

                    End If
                End If


                ' Every other message added before this point is followed by a return. So when a
                ' message is already here, it is the history-write warning, and the closing
                ' message says "with warnings".
                If msgActions.Count = 0 Then
                    msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                    {.Style = cEnums.eStyle.MsgBox,
                                     .Type = cEnums.eMessageTypes.None,
                                     .Message = String.Format("The Container has been received back successfully to Zone{0}{0}{1} ({2})", vbCrLf, receiveObject.zoneToReceiveTo.HZ_Description, receiveObject.zoneToReceiveTo.HZ_Zone),
                                     .UnitIDs = receiveObject.storageUnit, .TrackingIDs = ""})
                Else
                    msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                                   {.Style = cEnums.eStyle.MsgBox,
                                    .Type = cEnums.eMessageTypes.None,
                                    .Message = String.Format("The Container has been received back with warnings to Zone{0}{0}{1} ({2})", vbCrLf, receiveObject.zoneToReceiveTo.HZ_Description, receiveObject.zoneToReceiveTo.HZ_Zone),
                                    .UnitIDs = receiveObject.storageUnit, .TrackingIDs = ""})

                End If

                'just in case of warning
                Return msgActions

            End If


        Catch ex As Exception

            Dim msg = "Exception witihn [Receive_Units()]. Ex = " & ex.Message

            msgActions.Add(New HazMat.DataObjects.HelperObjects.Msg_Action With
                               {.Style = cEnums.eStyle.Alert,
                                .Type = cEnums.eMessageTypes.ErrorMsg,
                                .Message = msg})
            Return msgActions


        End Try

    End Function

End Class
