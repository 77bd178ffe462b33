Imports HazMat.DataObjects
Imports HazMat.Utils.Helpers
Imports System.Threading.Tasks

Public Class Create_Or_Reuse_Unit
    ''' <summary>
    ''' Creates a new container or resets an existing one, and returns messages for the user. An
    ''' early failure returns exactly one ShowMsg_No_Continue entry. Otherwise the list ends with
    ''' one OKOnly entry, which may follow warnings.
    ''' </summary>
    Public Async Function CreateOrReuseUnit(newUnitObject As NewUnitObject, user As HZT_Users) As Task(Of List(Of HelperObjects.Msg_Action))
        Dim sMsg As String = ""
        Dim DRCode As String
        Dim TrackingID As String
        Dim gslAction As New List(Of HelperObjects.Msg_Action)
        Dim NoSuchZone As Boolean
        Dim Qty As String
        Dim UOM As String
        Dim UnitChkExists As Boolean


        Try
            FENDELIOModelClass.LogController = "CombineUnits"
            FENDELIOModelClass.ControllerMethod = "POST"

            '----------------------------------------------------------------------------------------------------------
            '   Loop thru each Unit, Clean it (if reqd), add history record... 
            '       Optionally label waste-item...
            '----------------------------------------------------------------------------------------------------------

            ' ''If the create unit flag is true generate a new unit id
            If newUnitObject.gbUnitAutoCreateFlag Then
                Dim result = Await cClientNextIDs.NextStorageUnitID(newUnitObject.storageUnit, newUnitObject.storageUnitType.HZ_UnitType)
                If Not result.retval.IsValid Then
                    gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = result.retval.Type, .Message = result.retval.Message})
                    Return gslAction
                Else
                    ' The new id replaces storageUnit before any later step, so every later call
                    ' that uses storageUnit works on this id.
                    newUnitObject.storageUnit = result.NextID

                End If
            End If

            ' This stays empty when no waste code is selected. Either way it is passed on as the
            ' unit's DR codes and its top hazard.
            Dim DRcodesAsString As String
            DRcodesAsString = ""
            If newUnitObject.wasteCode IsNot Nothing Then
                mRetVal.r = modCommonFuncs.WasteCode_RetrieveMostHazardousUNNumber(newUnitObject.wasteCode.HZ_Waste, DRcodesAsString, "")
                ' An error here returns before any unit record is created or changed.
                If mRetVal.r.IsError Then
                    gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
                    Return gslAction
                End If
            End If

            ' Nothing here means a new container. The same test later picks the wording of the
            ' final message.
            If newUnitObject.storageUnitObject Is Nothing Then
                'No container selected so create one
                DRCode = "N"
                Try
                    ' A missing load limit is passed as 0 and a missing default status as an empty
                    ' string.
                    mRetVal.r = Await cUnit.CreateUnit(newUnitObject.storageUnit, Globals.user.HZ_Site, newUnitObject.CreationZone.HZ_Zone, "", newUnitObject.storageUnitType.HZ_UnitType, DRCode, DRcodesAsString, "", newUnitObject.storageUnitType.HZ_Tare, newUnitObject.storageUnitType.HZ_TareUOM, IIf(Not newUnitObject.storageUnitType.HZ_PercentLoadLimit.HasValue, 0, newUnitObject.storageUnitType.HZ_PercentLoadLimit), newUnitObject.storageUnitType.HZ_CleaningNeeded, If(newUnitObject.storageUnitType.HZ_DefaultStatus Is Nothing, "", newUnitObject.storageUnitType.HZ_DefaultStatus), "", "", "", "", "", "")
                    If Not mRetVal.r.IsValid Then
                        gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
                        Return gslAction
                    End If

                Catch ex As Exception
                    gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = DialogList.Error, .Message = "Exception within [Create_Or_Reuse_Unit.CreateOrReuseUnit()]. Ex = " & ex.Message})
                    Return gslAction
                End Try

            Else
                'An existing container is used to locate from other containers....

                'This code block is to address the case where the existing container is DIRTY
                'In this case we must force it to be clean before use or else have entered the "CLEAN REASON"
                'Clean the unit and record note as a clean within system history....
                '
                If newUnitObject.storageUnitObject.HZ_Clean <> "Y" Then
                    'NO user input during this operation
                    'FOR CONTAINER NOTE
                    '------------------
                    'in order to AUTOMATE CLEANING WE MUST 
                    '   1) SET CLEAN FLAG ON UNIT TO "Y"
                    '   2) RECORD A SYSTEM HISTORY RECORDING THE CLEANING ...
                    '------------------

                    mRetVal.r = Await cUnit.Storage_Unit_SetClean(newUnitObject.storageUnitObject.HZ_Unit, False)
                    ' If the clean flag cannot be set, no cleaning history is recorded.
                    If Not mRetVal.r.IsValid Then
                        gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
                        Return gslAction
                    End If

                    ' The history note records whether the unit still needed cleaning after use.
                    If newUnitObject.storageUnitObject.HZ_CleaningNeeded = "Y" Then
                        sMsg = String.Format(My.Resources.ResourcesNew.INFO_Unit_Dirty_and_Required_Cleaning_after_use_but_User_Chose_to_Proceed, newUnitObject.storageUnitObject.HZ_Unit)
                    Else
                        sMsg = String.Format(My.Resources.ResourcesNew.INFO_Unit_Dirty_but_does_not_Required_Cleaning_after_use, newUnitObject.storageUnitObject.HZ_Unit)
                    End If
                    mRetVal.r = Await cAuditing.cSystemHistory.RecordStorageUnitCleaned(Globals.user.HZ_Site, newUnitObject.storageUnitObject.HZ_Unit, sMsg)

                    ' A failed history record is kept as a warning rather than returned.
                    ' Processing goes on, and the final message then reads "with warnings" instead
                    ' of "successfully".
                    If Not mRetVal.r.IsValid Then
                        gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
                    End If

                End If

                'SET OTHER FIELDS IN ORDER TO FREE-UP THE UNIT OBJECT TO RE-USE
                'This block of code addresses the scenario where and existing unit is being re-used.
                '   If it has/had waste in it - we need to mark it as NO-WASTE but remember what it had (HZ_LASTWASTE)
                '   alsoe we store what it had (at the time)  in the TOP WASTE CODE space.

                If (String.IsNullOrEmpty(newUnitObject.storageUnitObject.HZ_LastWaste)) AndAlso (newUnitObject.wasteCode Is Nothing = False) Then

                    mRetVal.r = Await cUnit.SetStringField(newUnitObject.storageUnitObject.HZ_Unit, cUnit.eHZT_Storage_Units.HZ_LastWaste, newUnitObject.wasteCode.HZ_Waste)
                    If Not mRetVal.r.IsValid Then
                        gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
                        Return gslAction
                    End If

                    mRetVal.r = Await cUnit.SetStringField(newUnitObject.storageUnitObject.HZ_Unit, cUnit.eHZT_Storage_Units.HZ_TopHazard, DRcodesAsString)
                    If Not mRetVal.r.IsValid Then
                        gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
                        Return gslAction
                    End If

                End If

                'IF AN EXISTING CONTAINER WAS CHOSEN AND IT IS NOT IN THE SELECTED ZONE....
                If newUnitObject.storageUnitObject.HZ_Zone <> newUnitObject.CreationZone.HZ_Zone Then
                    'Associate unit with the zone selected by the user
                    mRetVal.r = Await cUnit.Move(newUnitObject.storageUnitObject.HZ_Unit, newUnitObject.CreationZone.HZ_Site, newUnitObject.CreationZone.HZ_Zone, "", True, String.Format("Container ({0}) Moved From Zone {1} To Zone {2} as Part of New Container", newUnitObject.storageUnitObject.HZ_Unit, newUnitObject.storageUnitObject.HZ_Zone, newUnitObject.CreationZone.HZ_Zone))
                    ' The unit is moved only when its zone differs from the chosen zone. The move
                    ' note names the old and new zone.
                    If Not mRetVal.r.IsValid Then
                        gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
                        Return gslAction
                    End If

                End If


            End If

            ' This flag alone decides whether a placeholder waste item is created. A reused unit
            ' needs both a waste code and an existing status of quantified waste. A new unit needs
            ' only a waste code.
            UnitChkExists = False
            If newUnitObject.gbLabelASpecificWaste Then
                If newUnitObject.storageUnitObject IsNot Nothing Then
                    Dim iQty As HelperObjects.Enums.eUnitWasteQuantifiedStatus = 0
                    ' The status is looked up by the unit id in storageUnit, not by the selected
                    ' object's HZ_Unit.
                    mRetVal.r = cUnit.Unit_WhatIsQuantifiedStatusOfWasteInUnit(newUnitObject.storageUnit, iQty)
                    If mRetVal.r.IsError Then
                        gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
                        Return gslAction
                    End If
                    UnitChkExists = If(iQty = HelperObjects.Enums.eUnitWasteQuantifiedStatus.Quantified AndAlso newUnitObject.wasteCode IsNot Nothing, True, False)
                Else
                    UnitChkExists = If(newUnitObject.wasteCode IsNot Nothing, True, False)
                End If
            End If


            'WASTE HAS BEEN SELECTED/ENTERED...
            TrackingID = ""
            UOM = ""
            ' With no placeholder, TrackingID stays empty and the success message carries an empty
            ' TrackingIDs.
            If UnitChkExists = True Then

                'Generate a new tracking ID for this waste in the newly created/reused unit.
                '
                'Create tracking ID needed to support traceabiltiy requirement for WASTE at all levels
                '(eg. plant, sub-plant, container, mfg. line and sub-lines within it...)
                'If Any of the supplied units contained waste then we are guaranteed that they were in agreement
                'and contained the same waste!
                Dim newTrackingID = Await cClientNextIDs.NextTrackingID(TrackingID)
                If Not newTrackingID.retval.IsValid Then
                    ' The tracking error is prefixed so the user can tell which step failed.
                    gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = newTrackingID.retval.Type, .Message = newTrackingID.retval.PrefixWith(My.Resources.ResourcesNew.ERROR_Creating_Tracking_Number).Message})
                    Return gslAction
                Else
                    TrackingID = newTrackingID.NextID

                End If

                ' A quantified waste uses the unit of measure the user chose. Otherwise the item
                ' is measured in percent.
                If newUnitObject.gbTreatAsQuantified Then UOM = newUnitObject.UOM.HZ_UOM Else UOM = cUOM.PercentUOM

                sMsg = "Waste Item placeholder record created via (New Container / Re-use Container) process."
                ' The placeholder holds zero quantities and is linked to the creation zone and to
                ' the unit id in storageUnit.
                mRetVal.r = Await cTrackedItem.Insert(TrackingID, 0D, 0D, UOM,
                                  Globals.user.HZ_Site, newUnitObject.CreationZone.HZ_Zone, newUnitObject.wasteCode.HZ_Waste, newUnitObject.storageUnit, "", newUnitObject.wasteCode.HZ_DRCode, sMsg, "", "", True)
                If Not mRetVal.r.IsValid Then
                    gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.PrefixWith(My.Resources.ResourcesNew.ERROR_Creating_Placeholder_Record).Message})
                    Return gslAction
                End If


                'do an AnalyseUnitHazard to reflect the change you've made
                Dim hResponseMsg = Await HazMatDLL.cUnit.AnalyseUnitHazard(cEnums.eTypeOfClassification.DontReClassify, newUnitObject.storageUnit, Nothing, Nothing, cEnums.eIsSourceOrTarget.NotSpecified, Nothing, "")
                ' Any non-zero status code aborts the run, and that code is passed on as the
                ' message Type.
                If hResponseMsg.iStatusCode <> 0 Then
                    gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = hResponseMsg.iStatusCode, .Message = hResponseMsg.sStatusMessage})
                    Return gslAction
                End If


                'Set the age for the container (but creates tracking records for the waste item...)
                mRetVal.r = Await HazMatDLL.SubRoutines.HZ5024.SetAgeForUnit(newUnitObject.storageUnit, Globals.user.HZ_Site, newUnitObject.CreationZone.HZ_Zone, "", TrackingID, False, Nothing)

                ' A failed age update is also only a warning. The placeholder item and hazard
                ' analysis already written stay in place.
                If Not mRetVal.r.IsValid Then
                    gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message})
                End If

            End If

            '----------------------------------------------------------------------------------------------------------
            '   Success Message .....
            '----------------------------------------------------------------------------------------------------------
            If gslAction.Count = 0 Then
                ' Count is zero here only if neither the history record nor the age update added a
                ' warning, because every other failure has already returned.
                If newUnitObject.storageUnitObject Is Nothing Then
                    gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.OKOnly, .Type = HelperObjects.Msg_Action.eType.Success, .Message = "The new Container has been created successfully.", .UnitIDs = newUnitObject.storageUnit, .TrackingIDs = TrackingID})
                Else
                    gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.OKOnly, .Type = HelperObjects.Msg_Action.eType.Success, .Message = "The existing Container has been reset successfully.", .UnitIDs = newUnitObject.storageUnit, .TrackingIDs = TrackingID})
                End If

            Else
                If newUnitObject.storageUnitObject Is Nothing Then
                    gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.OKOnly, .Type = HelperObjects.Msg_Action.eType.Success, .Message = "The new Container has been created with warnings.", .UnitIDs = newUnitObject.storageUnit, .TrackingIDs = TrackingID})
                Else
                    gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.OKOnly, .Type = HelperObjects.Msg_Action.eType.Success, .Message = "The existing Container has been reset with warnings.", .UnitIDs = newUnitObject.storageUnit, .TrackingIDs = TrackingID})
                End If

            End If
            Return gslAction

        Catch ex As Exception
            ' Any exception not caught earlier ends the run with a single error message. Nothing
            ' done before the exception is undone here.
            sMsg = "Exception witihn [Create_Or_Reuse_Unit.CreateOrReuseUnit()]. Ex = " & ex.Message
            gslAction.Add(New HelperObjects.Msg_Action With {.Style = HelperObjects.Msg_Action.eStyle.ShowMsg_No_Continue, .Type = DialogList.Error, .Message = sMsg})
            Return gslAction
        End Try
    End Function

End Class
