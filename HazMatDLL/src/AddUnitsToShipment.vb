' Adds each scanned unit to a shipment and records its GPS position, turning each unit's failure
' into a dialog message and ending with one summary message. A failing unit never stops the loop:
' its message names the unit and processing moves on to the next one. The summary's wording
' depends only on whether any unit message was added. A separate method stamps received dates on a
' unit's tracking records that lack them.
Imports HazMat.DataStore.Abstractions
Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports Xamarin.Forms
Public Class AddUnitsToShipment

    Public Async Function addUnitsToShipment(ByVal shipmentObjects As ShipmentObject,
                                             ByVal user As HZT_Users) As Task(Of List(Of Msg_Action))
        Dim MSG_Actions As New List(Of Msg_Action)
        ''>>>>> Create Log Object now
        FENDELIOModelClass.LogController = "AddUnitsToShipment"
        FENDELIOModelClass.ControllerMethod = "POST"

        For Each su In shipmentObjects.shipmentUnits
            Try
                ' The unit ID is trimmed and upper-cased for the add and GPS calls. Per-unit messages
                ' keep the ID as scanned.
                mRetVal.r = Await cShipments.AddStorageUnitToShipment(shipmentObjects.ShippingIDsObject.HZ_ShippingID, su.HZ_Unit.Trim().ToUpper(), cEnums.eShipBulkType.Any, shipmentObjects.gbUNCLASSUNQTYWASTE, shipmentObjects.gbAUDITING, shipmentObjects.gbAllowEmptyUnits, shipmentObjects.PARAM_TransferWasteToBulkContainerIfBulkShipment, shipmentObjects.PARAM_RestrictEmptyContainersThatAreDirtyAndRequireCleaning)
                ' When the add fails, the GPS call is skipped for that unit.
                If Not mRetVal.r.IsValid Then
                    MSG_Actions.Add(New Msg_Action With {.Style = cUtilities.eMSG_Style.INFO_DIALOG_OKCANCEL, .ErrorTargetID = su.HZ_Unit, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                    Continue For
                End If
                mRetVal.r = Await cUnit.SetGPS(su.HZ_Unit.Trim().ToUpper(), shipmentObjects.GPS)
                ' A GPS failure is reported even though the unit was already added, so the summary
                ' will still warn about partial failure.
                If Not mRetVal.r.IsValid Then MSG_Actions.Add(New Msg_Action With {.Style = cUtilities.eMSG_Style.INFO_DIALOG_OKCANCEL, .ErrorTargetID = su.HZ_Unit, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})

            Catch ex As Exception
                ' Exceptions from either call are turned into WARNING messages that carry the
                ' exception text, instead of ending the whole batch.
                MSG_Actions.Add(New Msg_Action With {.Style = cUtilities.eMSG_Style.INFO_DIALOG_OKCANCEL, .ErrorTargetID = su.HZ_Unit, .Type = cUtilities.eMSG_Type.WARNING, .Message = ex.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                Continue For
            End Try
        Next


        ' The summary is always appended last. For example, with three units and one failed GPS
        ' call, the list holds two entries: that unit's message, then the warning summary. An
        ' empty unit list returns only the success message.
        If MSG_Actions.Count = 0 Then
            ''---Populate MSG_Actions list and return
            MSG_Actions.Add(New Msg_Action With {.Style = cUtilities.eMSG_Style.INFO_DIALOG_OKCANCEL, .Type = cUtilities.eMSG_Type.INFO, .Message = My.Resources.ResourcesNew.INFO_Units_Added_to_Shipment_Successfully, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        Else
            MSG_Actions.Add(New Msg_Action With {.Style = cUtilities.eMSG_Style.INFO_DIALOG_OKCANCEL, .Type = cUtilities.eMSG_Type.WARNING, .Message = My.Resources.ResourcesNew.INFO_Some_Units_May_not_have_been_Added_to_Shipment & Environment.NewLine & Environment.NewLine & My.Resources.ResourcesNew.MSG_See_Pending_Tab_for_more_details, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        End If

        Return MSG_Actions
    End Function

    ''' <summary>
    ''' Returns Valid even when no record matched.
    ''' </summary>
    Public Async Function TrackingID_SetDateReceivedIfNotSetAlready(ByVal UnitID As String) As Task(Of cRetval)
        ''This function searches out all Tracking ID records where the dateReceived is not set
        ''and sets both ORIGINALLY received and CURRENTLY received dates to UTCNOW.

        Try

            Dim myTrackingIDs As New List(Of HZP_TrackingID)
            Dim storeManager = DependencyService.Get(Of IStoreManager)()
            myTrackingIDs = Await storeManager.TrackingidStore.GetTrackingIDWhereReceivedIfNotSetAlready(False, UnitID)

            For i As Integer = 0 To myTrackingIDs.Count - 1
                ' Each date takes its own UtcNow call, so the two values can differ slightly.
                myTrackingIDs(i).HZ_OriginalDateReceived = DateTime.UtcNow()
                myTrackingIDs(i).HZ_CurrentDateReceived = DateTime.UtcNow()
                ' Records are saved one at a time. An exception part way through leaves earlier
                ' records updated and returns an Error cRetval instead of throwing.
                Await storeManager.TrackingidStore.UpdateAsync(myTrackingIDs(i))
            Next
            Return New cRetval(eRetval.Valid)

        Catch ex As Exception
            Return New cRetval(eRetval.Error, "Exception within 'frmHZ1006_A.TrackingID_SetDateReceivedIfNotSetAlready()'. Ex = " & ex.Message)
        End Try

    End Function


End Class
