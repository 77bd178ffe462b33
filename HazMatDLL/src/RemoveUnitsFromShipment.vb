' Takes the units of a shipment off it one at a time and returns a list of Msg_Action entries for
' the screen. For each unit, four steps run in order: remove its tracked items, remove the unit,
' set its GPS to the shipment's GPS, and record the removal in system history. The first failing
' step or exception adds one message and moves on to the next unit. After the loop, the shipment's
' printed documents are marked invalid once. A final summary message is always appended.
' TrackingID_SetDateReceivedIfNotSetAlready stamps received dates on a unit's tracking IDs through
' the store manager from DependencyService.
Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports HazMat.DataStore.Abstractions
Imports Xamarin.Forms
Public Class RemoveUnitsFromShipment

    Public Async Function removeUnitsFromShipment(ByVal shipmentObjects As ShipmentObject, ByVal user As HZT_Users) As Task(Of List(Of Msg_Action))
        Dim msgs As List(Of Msg_Action) = New List(Of Msg_Action)
        FENDELIOModelClass.LogController = "RemoveUnitsFromShipment"
        FENDELIOModelClass.ControllerMethod = "POST"

        ' A unit whose step fails may be left half processed; for example, tracked items removed
        ' but the unit still on the shipment.
        For Each storageItem As Storage_Xref_Waste In shipmentObjects.shipmentUnits
            Try
                If Not Await SQLs.Update.Shipping_RemoveAllTrackedItemsInStorageUnitFromShipment(storageItem.HZ_Unit) Then
                    msgs.Add(New Msg_Action() With {.Style = eAction_Box.Style_OK, .ErrorTargetID = storageItem.HZ_Unit, .Type = eAction_Box.TypeError, .Message = String.Format("Unable to Remove Unit {0} Tracked Items From Shipment", storageItem.HZ_Unit), .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                    Continue For
                End If

                If Not Await SQLs.Update.Shipping_RemoveUnitFromShipment(storageItem.HZ_Unit) Then
                    msgs.Add(New Msg_Action() With {.Style = eAction_Box.Style_OK, .ErrorTargetID = storageItem.HZ_Unit, .Type = eAction_Box.TypeError, .Message = String.Format("Unable to Remove Unit {0} From Shipment", storageItem.HZ_Unit), .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                    Continue For
                End If

                ' GPS and history run only after both removals succeed, so a unit that is still on
                ' the shipment keeps its location.
                mRetVal.r = Await cUnit.SetGPS(storageItem.HZ_Unit, shipmentObjects.GPS)
                If Not mRetVal.r.IsValid Then
                    msgs.Add(New Msg_Action() With {.Style = eAction_Box.Style_OK, .ErrorTargetID = storageItem.HZ_Unit, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                    Continue For
                End If


                mRetVal.r = Await cAuditing.cSystemHistory.RecordStorageUnitRemovedFromShipment(storageItem.HZ_Unit, storageItem.HZ_Site, storageItem.HZ_ShippingID, "")
                If Not mRetVal.r.IsValid Then
                    ' History failures carry no screen instruction, unlike the other per-unit
                    ' messages.
                    msgs.Add(New Msg_Action() With {.Style = eAction_Box.Style_OK, .ErrorTargetID = storageItem.HZ_Unit, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = ""})
                    Continue For
                End If
            Catch ex As Exception
                msgs.Add(New Msg_Action() With {.Style = eAction_Box.Style_OK, .ErrorTargetID = storageItem.HZ_Unit, .Type = eAction_Box.TypeError, .Message = String.Format("Unable to Remove Unit {0} From Shipment. Ex = {1}", storageItem.HZ_Unit, ex.Message), .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})

            End Try
        Next

        'Change shipping since it was removed from the trip.
        If Not Await modCommonFunctions.Shipping_IfShippingDocumentsHaveBeenPrintedThenSetThemToBeInvalid(shipmentObjects.ShippingIDsObject.HZ_ShippingID) Then
            ' This entry has no ErrorTargetID because it concerns the whole shipment rather than
            ' one unit.
            msgs.Add(New Msg_Action() With {.Style = eAction_Box.Style_OK, .Type = eAction_Box.TypeError, .Message = "Unable to Set Shipping Documents Invalid", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        End If

        ' The count includes the document failure, so a clean unit run can still end with an
        ' alert. The returned list is never empty; for example, two failing units give two errors
        ' plus the alert, three entries in all.
        If msgs.Count = 0 Then
            msgs.Add(New Msg_Action() With {.Style = eAction_Box.Style_OK, .Type = eAction_Box.TypeMessage, .Message = "All Units Moved Successfully", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        Else
            msgs.Add(New Msg_Action() With {.Style = eAction_Box.Style_OK, .Type = eAction_Box.TypeAlert, .Message = "Some Units May Not have been Moved.", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        End If

        Return msgs
    End Function

    Public Async Function TrackingID_SetDateReceivedIfNotSetAlready(ByVal UnitID As String) As Task(Of cRetval)
        Try
            ' Run thru all the tracking ids looking for those that don't have the original received date. When that date is null, then set both 
            ' the original and current date received to today's date.
            Dim ALLTrackingIDs As New List(Of HZP_TrackingID)
            Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)
            ' The store call selects the unit's tracking IDs for update; an empty list skips the
            ' loop and still returns Valid.
            ALLTrackingIDs = Await storeManager.TrackingidStore.GetTrackingIDWhereReceivedIfNotSetAlready(False, UnitID)

            For x = 0 To ALLTrackingIDs.Count - 1
                ' The two dates come from separate UtcNow reads, so they can differ by a tiny
                ' amount.
                ALLTrackingIDs(x).HZ_OriginalDateReceived = DateTime.UtcNow
                ALLTrackingIDs(x).HZ_CurrentDateReceived = DateTime.UtcNow
                ' Updates are saved one at a time, so an exception part way through leaves the
                ' earlier items updated while the method returns Error.
                Await storeManager.TrackingidStore.UpdateAsync(ALLTrackingIDs(x))
            Next
            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            Return New cRetval(eRetval.[Error],
                               "Exception within 'frmHZ1006_A.TrackingID_SetDateReceivedIfNotSetAlready()'. Ex = " & ex.Message)
        End Try
    End Function
End Class
