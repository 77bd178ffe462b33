' Records a new quantity for a storage unit, given either as a percentage or in a measured unit,
' then updates the unit's history, last-seen time and age. QuantifyWaste runs in a fixed order.
' First comes a load-limit check, chosen by whether the UOM is the system percentage UOM. Next is
' the proportional weight/volume overwrite, then a read of the unit's site and zone, and finally
' three follow-up updates that use that row. A failure up to and including the row read returns at
' once with a single message. Later failures add a message and carry on. The second method stamps
' missing received dates on the unit's tracking records.
Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports HazMat.DataStore.Abstractions
Imports HazMatDLL.cEnums


Public Class Quantify_Waste

#Region "Quantify Waste"
    Public Async Function QuantifyWaste(ByVal quantifyObject As QuantifyObject, ByVal user As HZT_Users) As Task(Of List(Of Msg_Action))

        Dim msgs As New List(Of Msg_Action)

        FENDELIOModelClass.LogController = "Quantify_Waste"
        FENDELIOModelClass.ControllerMethod = "POST"

        ' subs expect to recieive state of the form as it was prior to adjusting units, when adjusting units based on USER's SUPPLIED PERCENTAGE.
        Dim _FormState_Qty_Entered_Weight As Decimal = 0

        ' Case and outer spaces are ignored, so a UOM differing from the percentage parameter only
        ' in those still takes the percentage path.
        If quantifyObject.UOM.HZ_UOM.ToUpper.Trim = cSysParams.HZ_PercentageUOM.ToUpper.Trim Then

            ' The percentage goes to the check without conversion; nothing has been changed yet
            ' when this returns early.
            mRetVal.r = modCommonFuncs.CheckLoadLimit_Unquantified(quantifyObject.QtyToTransact, quantifyObject.Unit, "", False, True)
            If mRetVal.r.IsValid = False Then
                msgs.Add(New Msg_Action() With {.Style = Style.Success, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
                Return msgs
            End If

        Else

            ' QtyToTransact must convert to Decimal here; the form-state weight is still 0 because
            ' no adjustment has happened.
            mRetVal.r = modCommonFuncs.CheckLoadLimit_Quantified(CDec(quantifyObject.QtyToTransact), quantifyObject.UOM.HZ_UOM, quantifyObject.Unit, "", False, False, False, 0D, _FormState_Qty_Entered_Weight)
            If mRetVal.r.IsValid = False Then
                msgs.Add(New Msg_Action() With {.Style = Style.Success, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
                Return msgs
            End If

        End If


        ' This repeats the earlier test, so the adjustment always matches the kind of check that
        ' just passed.
        If quantifyObject.UOM.HZ_UOM.ToUpper.Trim = cSysParams.HZ_PercentageUOM.ToUpper.Trim Then	' DETERMINE: % update code
            mRetVal.r = Await cUnit.AdjustUnitsWeightVolume_Unquantified_Overwrite_Proportionally(quantifyObject.Unit, quantifyObject.QtyToTransact)
        Else
            mRetVal.r = Await cUnit.AdjustUnitsWeightVolume_Quantified_Overwrite_Proportionally(quantifyObject.Unit, quantifyObject.QtyToTransact, quantifyObject.UOM.HZ_UOM, quantifyObject.PARAM_ApportionWeightEqually)    ' normal qty update code
        End If

        ' If the overwrite fails, history, last-seen and age updates are all skipped.
        If mRetVal.r.IsValid = False Then
            msgs.Add(New Msg_Action() With {.Style = Style.Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
            Return msgs
        End If

        ' Only site and zone are requested because they are the only columns read from the row
        ' below.
        Dim sudRow As HZP_Storage_Units = Nothing
        Dim sudCols As New cUnit.UnitFieldList
        sudCols.Add(cUnit.eHZT_Storage_Units.HZ_Site)
        sudCols.Add(cUnit.eHZT_Storage_Units.HZ_Zone)
        ' A failure here returns after the quantity has already been overwritten, leaving the
        ' follow-up updates undone.
        mRetVal.r = cUnit.GetRow(quantifyObject.Unit, sudRow, sudCols)
        If mRetVal.r.IsValid = False Then
            msgs.Add(New Msg_Action() With {.Style = Style.Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
            Return msgs
        End If
        ' From here on, failures show a message box and add a message, but do not return. The quantity change
        ' already stands.
        mRetVal.r = Await cAuditing.cSystemHistory.RecordStorageUnitQuantified(quantifyObject.Unit, sudRow.HZ_Site, CDec(quantifyObject.QtyToTransact), quantifyObject.UOM.HZ_UOM, "")
        If mRetVal.r.IsValid = False Then
            msgs.Add(New Msg_Action() With {.Style = Style.Continue, .Type = mRetVal.r.Type, .Message = My.Resources.ResourcesNew.INFO_System_History_Entry_Failed_Transaction_Unaffected & ":" & mRetVal.r.Message})
            FENDELIOHazCommonFunctions.FENDELIOMsg_Box(My.Resources.ResourcesNew.INFO_System_History_Entry_Failed_Transaction_Unaffected & ":" & mRetVal.r.Message, cEnums.MsgBoxStyle.Exclamation, "")	' advise of failure but DO NOT exit.
        End If

        mRetVal.r = Await cUnit.SetDateTimeLastSeen(quantifyObject.Unit)
        If mRetVal.r.IsValid = False Then
            msgs.Add(New Msg_Action() With {.Style = Style.Continue, .Type = mRetVal.r.Type, .Message = My.Resources.ResourcesNew.INFO_Update_of_Last_Seen_Date_Failed_Transaction_Unaffected & ":" & mRetVal.r.Message})
            FENDELIOHazCommonFunctions.FENDELIOMsg_Box(My.Resources.ResourcesNew.INFO_Update_of_Last_Seen_Date_Failed_Transaction_Unaffected & ":" & mRetVal.r.Message, cEnums.MsgBoxStyle.Exclamation, "")	' advise of failure but DO NOT exit.
        End If

        mRetVal.r = Await SubRoutines.HZ5024.SetAgeForUnit(quantifyObject.Unit, sudRow.HZ_Site, sudRow.HZ_Zone, Nothing, Nothing, False, quantifyObject.ComplianceDate)        ' NULL mean the values are retrieved in the SUB routine
        If mRetVal.r.IsValid = False Then
            msgs.Add(New Msg_Action() With {.Style = Style.Continue, .Type = mRetVal.r.Type, .Message = My.Resources.ResourcesNew.INFO_Update_of_Compliance_Date_Failed_Transaction_Unaffected & ":" & mRetVal.r.Message})
            FENDELIOHazCommonFunctions.FENDELIOMsg_Box(My.Resources.ResourcesNew.INFO_Update_of_Compliance_Date_Failed_Transaction_Unaffected & ":" & mRetVal.r.Message, cEnums.MsgBoxStyle.Exclamation, "")	' advise of failure but DO NOT exit.
        End If

        ' As in the early returns, the summary is appended last; any follow-up failure turns it
        ' into a Warning alongside its own message.
        If msgs.Count = 0 Then msgs.Add(New Msg_Action() With {.Style = Style.Success, .Type = eRetval.Valid, .Message = "Operation completed successfully."}) Else msgs.Add(New Msg_Action() With {.Style = Style.Success, .Type = eRetval.Warning, .Message = "Operation completed with warning(s)."})

        Return msgs

    End Function
#End Region
#Region "TrackingID"
    Public Async Function TrackingID_SetDateReceivedIfNotSetAlready(ByVal UnitID As String) As Task(Of cRetval)
        Try
            Dim results As New List(Of HZP_TrackingID)
            Dim storeManager = Xamarin.Forms.DependencyService.Get(Of IStoreManager)()

            ' Only this unit's records with the flag False are fetched; an empty list returns
            ' Valid without any update.
            results = CType(Await storeManager.TrackingidStore.GetTrackingIDWhereReceivedIfNotSetAlready(False, UnitID), List(Of HZP_TrackingID))
            For index = 0 To results.Count - 1
                results(index).HZ_OriginalDateReceived = Date.UtcNow
                results(index).HZ_CurrentDateReceived = Date.UtcNow
                ' Records are saved one at a time, so an exception leaves earlier ones updated and
                ' returns Error with the exception text.
                Await storeManager.TrackingidStore.UpdateAsync(results(index))
            Next
            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            Return New cRetval(eRetval.[Error], "Exception within 'frmHZ1006_A.TrackingID_SetDateReceivedIfNotSetAlready()'. Ex = " & ex.Message)
        End Try
    End Function
#End Region
End Class
