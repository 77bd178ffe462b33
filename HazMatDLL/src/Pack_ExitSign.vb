' Packs an exit sign into a storage unit. It first checks that the unit's current contents plus
' the activity of each of the sign's nuclides stay within the unit's maximum. It then creates a
' tracked item, or repoints an existing one at this unit, and writes one extension row per
' nuclide. Finally it refreshes the unit's dates, age and hazard classification and records
' history. PackItems returns Msg_Action instructions for the client, and the shared mRetVal.r is
' overwritten by every call, so each validity check must directly follow its own call.
Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports HazMatDLL.SubRoutines

Public Class Pack_ExitSign
    Public Async Function PackItems(ByVal exitSign As ExitSignObject, ByVal user As HZT_Users) As Task(Of List(Of Msg_Action))
        Dim instructions As New List(Of Msg_Action)

        ' Sets the controller name and method that the later data calls are logged under.
        FENDELIOModelClass.LogController = "PackItems"
        FENDELIOModelClass.ControllerMethod = "POST"

        Dim gsStorageUnitContents As Decimal = 0
        ' The unit's present total, in the exit sign's unit of measure, is written into
        ' gsStorageUnitContents for the capacity check below.
        mRetVal.r = cUnit.SumQuantified(exitSign.storageUnit, exitSign.gsUOM, gsStorageUnitContents)
        If Not mRetVal.r.IsValid Then
            instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
            Return instructions
        End If

        Dim totalActivityToMove As Decimal = 0

        For Each itemN As ItemNuclide In exitSign.itemNuclides
            Dim itemActivity As Decimal
            ' HZ_OriginalQty is overwritten on each pass, so after the loop it holds only the last
            ' nuclide's initial activity.
            exitSign.trackingIdObject.HZ_OriginalQty = itemN.HZ_InitialActivity
            ' Derives this nuclide's activity into itemActivity from its initial activity, the
            ' sign's manufacture date and the nuclide itself.
            mRetVal.r = cTrackingID_Extension.CalculateSignActivity(itemActivity, exitSign.trackingIdObject.HZ_OriginalQty, exitSign.trackingID_Extension.HZ_DateManufactured, itemN.HZ_Nuclide)
            If Not mRetVal.r.IsValid Then
                instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                Return instructions
            End If

            ' For example, nuclides giving 1.5 and 2.25 make totalActivityToMove 3.75.
            totalActivityToMove += itemActivity
        Next

        ' An empty maximum means the target unit has no limit, and the check is skipped.
        If exitSign.gsTOUNITMAXACTIVITY <> "" Then
            Dim gdActivityIfTransferred As Decimal = gsStorageUnitContents + totalActivityToMove
            ' With contents 10, a move of 3.75 and a maximum of 12, the total is 13.75 and packing
            ' is refused, formatted to at most two decimals.
            If gdActivityIfTransferred > CDec(exitSign.gsTOUNITMAXACTIVITY) Then
                instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = cEnums.eResponseType.ERROR_Message_Only_No_Title, .Message = String.Format("Cannot add " & exitSign.gsEXTENSIONTYPETEXT & "." & _
                                             "Total Activity for the box would be {0:0.##} {1}. Maximum is {2:0.##} {1}.", _
                                             gdActivityIfTransferred, exitSign.gsUOM, CDec(exitSign.gsTOUNITMAXACTIVITY)), _
                                    .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                Return instructions
            End If
        End If

        ' A tracked item with no unit gets a new tracked item record, while one already in a unit
        ' has its record moved to this unit.
        If exitSign.trackingIdObject.HZ_Unit Is Nothing Then
            Dim sNewTrackingId As String = ""
            If exitSign.gbUSETRACKINGPREPRINTS = True Then
                sNewTrackingId = exitSign.prePrintTrackingID
            Else
                ' The generated ID comes back in NextID, and a failure is shown as a warning
                ' prefixed with the resource text.
                Dim NextIDsResult = Await cClientNextIDs.NextTrackingID(sNewTrackingId)

                If Not NextIDsResult.retval.IsValid Then
                    instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Warning, .Type = NextIDsResult.retval.Type,
                                 .Message = NextIDsResult.retval.PrefixWith(My.Resources.ResourcesNew.ERROR_Creating_Tracking_Number).Message})
                    Return instructions
                End If
                sNewTrackingId = NextIDsResult.NextID
            End If

            Dim sLocation As String = exitSign.storageUnitObject.HZ_Zone
            Dim sComments As String = "Radioactive Item Packed."

            ' Both quantity arguments get the summed activity, and the location is the storage
            ' unit's zone.
            mRetVal.r = Await cTrackedItem.Insert(sNewTrackingId, totalActivityToMove, totalActivityToMove, exitSign.gsUOM, user.HZ_Site, sLocation, exitSign.gsWASTECODE, exitSign.storageUnit, "", "", sComments, "", "", True)
            If Not mRetVal.r.IsValid Then
                instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = mRetVal.r.Type, .Message = "Error creating Tracked Item." & mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                Return instructions
            Else
                ' The new ID is stored only after the insert succeeds, so the extension rows below
                ' attach to it.
                exitSign.trackingId = sNewTrackingId
            End If
        Else
            ' In VB, a string compared to Nothing with = is also equal when it is empty, so both
            ' cases fall back to the preprinted ID.
            If exitSign.trackingId = Nothing Then exitSign.trackingId = exitSign.prePrintTrackingID
            mRetVal.r = Await cTrackedItem.UpdateAsync(exitSign.trackingId, exitSign.storageUnit, totalActivityToMove, exitSign.gsUOM)
            If Not mRetVal.r.IsValid Then
                instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = mRetVal.r.Type, .Message = "Failed to update the Tracked Item record." & mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                Return instructions
            End If
        End If


        ' Every row shares the sign's manufacturer, serial, model and licence details and differs
        ' only in initial activity and nuclide. A failure here returns after the tracked item has
        ' already been written, which is why the message asks the user to repeat the operation.
        For Each itemN As ItemNuclide In exitSign.itemNuclides
            mRetVal.r = Await cTrackingID_Extension.InsertOrUpdateAsync(exitSign.trackingId, exitSign.gsEXTENSIONTYPE, exitSign.trackingID_Extension.HZ_Manufacturer,
                  exitSign.trackingID_Extension.HZ_DateManufactured, exitSign.trackingID_Extension.HZ_SerialNo, exitSign.trackingID_Extension.HZ_ModelNo, exitSign.trackingID_Extension.HZ_LicenceNo,
                  itemN.HZ_InitialActivity, exitSign.trackingID_Extension.HZ_Type, itemN.HZ_Nuclide.HZ_Nuclide)

            If Not mRetVal.r.IsValid Then
                instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = mRetVal.r.Type, .Message = "Update of Extension Info failed.  Please do this " & exitSign.gsEXTENSIONTYPETEXT & " again." & mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
                Return instructions
            End If
        Next

        ' From here on, failures only append a message, and the method carries on to the remaining
        ' steps.
        mRetVal.r = Await cUnit.SetDateTimeLastSeen(exitSign.storageUnit)
        If Not mRetVal.r.IsValid Then
            instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = mRetVal.r.Type, .Message = "Update of Date Last Seen failed, but the transaction was unaffected:" & mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        End If

        mRetVal.r = Await SubRoutines.HZ5024.SetAgeForUnit(exitSign.storageUnit, user.HZ_Site, exitSign.storageUnitObject.HZ_Zone, Nothing, Nothing, False, Nothing)
        If Not mRetVal.r.IsValid Then
            instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = mRetVal.r.Type, .Message = "Update of Active/Compliance Date failed, but the transaction was unaffected:" & mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        End If

        Dim sNotes As String = ""
        ' Reclassifies the unit's hazard as the target of the move, and any nonzero status code
        ' becomes a warning.
        Dim response = Await cUnit.AnalyseUnitHazard(cEnums.eTypeOfClassification.ReClassify, exitSign.storageUnit, Nothing, Nothing, cEnums.eIsSourceOrTarget.IsTarget, Nothing, sNotes)


        If response.iStatusCode <> 0 Then
            instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Warning, .Type = response.iStatusCode, .Message = response.sStatusMessage})
        End If

        mRetVal.r = Await cUnit.SetDateTimeCreated(exitSign.storageUnit)
        If Not mRetVal.r.IsValid Then
            instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = mRetVal.r.Type, .Message = "Update of Packing Date failed, but the transaction was unaffected:" & mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        End If

        ' A string compared with <> "" is also false for Nothing, so history is recorded only when
        ' the item came from another unit, which is the update branch.
        If exitSign.trackingIdObject.HZ_Unit <> "" Then
            mRetVal.r = Await cAuditing.cSystemHistory.RecordStorageUnitsCombined(exitSign.trackingIdObject.HZ_Unit, exitSign.storageUnit, user.HZ_Site, exitSign.gsEXTENSIONTYPETEXT & " " & exitSign.trackingId & " packed.")
            If Not mRetVal.r.IsValid Then
                instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = mRetVal.r.Type, .Message = "Failed to log the Combine to System History, but the transaction was unaffected:" & mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
            End If

            mRetVal.r = Await cAuditing.cSystemHistory.RecordTracked_Item_Moved_Between_Storage_Units(exitSign.trackingId, exitSign.trackingIdObject.HZ_Unit, exitSign.storageUnit, totalActivityToMove, user.HZ_Site, exitSign.gsEXTENSIONTYPETEXT & " " & exitSign.trackingId & " packed.")
            If Not mRetVal.r.IsValid Then
                instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = mRetVal.r.Type, .Message = "Failed to log the change of the Tracked Item's Unit to System History, but the transaction was unaffected:" & mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
            End If
        End If

        ' Reaching this point means no step returned early, so an empty list means every later
        ' step passed and a single completion message is returned. Otherwise a closing message
        ' about warnings is appended after the collected ones.
        If instructions.Count = 0 Then
            instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = cEnums.eResponseType.NO_RESPONSE, .Message = "Item Packed Successfully", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        Else
            instructions.Add(New Msg_Action With {.Style = cEnums.ePopupType.Error, .Type = cEnums.eResponseType.Success_Message_Only, .Message = "Item Packed With Warnings.", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        End If

        Return instructions
    End Function
End Class
