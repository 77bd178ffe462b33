' Combines the waste held in one or more source containers into a target container and returns the
' messages the caller should show. CombineUnits runs its checks in a fixed order: it gathers the
' tracked items, checks each source against the target's zone, optionally checks the load limit,
' then checks the target's status and the compatibility of every tracked item. It stops at the
' first failure. The writes all happen in CombineWasteInSourceUnitsIntoTargetUnit, which runs only
' after every check has passed. Results pass between steps through the shared mRetVal.r and
' through HZ5010.ResponseMessage status codes, where 0 means success.
Imports HazMatDLL.SubRoutines
Imports HazMat.Utils.Helpers
Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports HazMat.DataStore.Abstractions


Public Class Combine_Units
	''' <summary>
	''' Resolved once from the Xamarin.Forms DependencyService and shared by every instance, so the
	''' IStoreManager implementation must be registered before this class is first used.
	''' </summary>
	Private Shared storeManager As IStoreManager = Xamarin.Forms.DependencyService.Get(Of IStoreManager)()


	''' <summary>
	''' Each failed check adds exactly one message and returns straight away, so the caller gets a
	''' one-item list whose Instruction string is the screen command to run next. The user parameter
	''' is not read in this method; the later steps use Globals.user instead.
	''' </summary>
	Public Async Function CombineUnits(combineObject As HazMat.DataObjects.CombineObject, user As HZT_Users) As Task(Of List(Of Msg_Action))
		Dim lstMsgActions As New List(Of Msg_Action)
		' These are shared static fields, so they hold whichever controller name was set last.
		FENDELIOModelClass.LogController = "CombineUnits"
		FENDELIOModelClass.ControllerMethod = "POST"


		' Filled by the retrieval call below with the tracked items from all source units, and
		' later passed whole to CheckCompatibility.
		Dim lstTrackedItems As List(Of HZP_TrackingID) = Nothing
		Dim AnyTrackedItems As Boolean = False

		' Holds only the unit IDs, which is the form the load-limit check takes.
		Dim lstSourceUnits As New List(Of String)
		Dim storageUnit As Storage_Xref_Waste

		For Each storageUnit In combineObject.SourceUnitsToCombine
			lstSourceUnits.Add(storageUnit.HZ_Unit)
		Next

		'TFS #5307
		If (modCommonFunctions.StorageUnit_RetrieveAllTrackedItemsInStorageUnits(combineObject.SourceUnitsToCombine, lstTrackedItems, AnyTrackedItems)) = False Then
			lstMsgActions.Add(New Msg_Action With {
					 .Style = 2,
					 .Type = Msg_Action.MessageType.ModalErrorMessage,
					 .Message = "There was an error retrieving the Waste Items within the Container(s).",
					 .Instruction = ""
				})
			Return lstMsgActions
		End If

		' When the sources hold no tracked items, the combine ends with an information message
		' rather than an error, and nothing is written.
		If AnyTrackedItems = False Then
			lstMsgActions.Add(New Msg_Action With {
					 .Style = Msg_Action.MessageStyle.Warning_StandardMsg_YesNoButton,
					 .Type = Msg_Action.MessageType.InformationMessage,
					 .Message = "There is not waste in any of the source Container(s).",
					 .Instruction = ""
				})
			Return lstMsgActions
		End If


		' Each source is checked on its own against the target unit. The first one that is not
		' allowed stops the whole combine, even if the other sources would pass.
		For Each storageUnit In combineObject.SourceUnitsToCombine
			mRetVal.r = modCommonFuncs.IsAllowedAtTargetSiteZone(cEnums.eTypeOfTrackedItem.StorageUnit, True, True, combineObject.gbDispostalRouteCheck, False, False, False, False, "", "", storageUnit.HZ_Unit, "", "", "", "", combineObject.ToStorageUnit.HZ_Unit, "", "")
			If (mRetVal.r.IsValid() = False) Then
				lstMsgActions.Add(New Msg_Action With {
									 .Style = Msg_Action.MessageStyle.Critical_StandardMsg_AcknowledgeButtonOnly,
									 .Type = mRetVal.r.Type,
									 .Message = mRetVal.r.Message,
								  .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"
									})
				Return lstMsgActions
			End If
		Next

		'TFS #6056
		'Are we going to exceed weight limit? 
		If (combineObject.gbWeightLimitCheck = True) Then
			' Every source ID is passed in one call together with the target, so the check covers
			' all the sources at once rather than one at a time.
			mRetVal.r = modCommonFuncs.CheckLoadLimit_CombiningUnitsIntoUnit(lstSourceUnits, combineObject.ToStorageUnit.HZ_Unit, False, False, False)
			If (mRetVal.r.IsValid() = False) Then
				lstMsgActions.Add(New Msg_Action With {
					 .Style = Msg_Action.MessageStyle.Critical_StandardMsg_AcknowledgeButtonOnly,
					 .Type = mRetVal.r.Type,
					 .Message = mRetVal.r.Message,
												  .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"
														})
				Return lstMsgActions
			End If
		End If

		'HZ5011
		Dim TOUnit_IsEmpty As Boolean = True
		Dim vHZ5011 As SubRoutines.HZ5011.ResultsOfRoutine = Await SubRoutines.HZ5011.CheckStorageUnitStatus(combineObject.ToStorageUnit.HZ_Unit, False, False, "")
		Select Case vHZ5011.ReturnCode
			Case SubRoutines.HZ5011.eHZ5011Codes.StorageUnit_NotEmpty
				TOUnit_IsEmpty = False
			Case SubRoutines.HZ5011.eHZ5011Codes.RuntimeError
				lstMsgActions.Add(New Msg_Action With {
						 .Style = Msg_Action.MessageStyle.Critical_StandardMsg_AcknowledgeButtonOnly,
					 .Type = Msg_Action.MessageType.ModalErrorMessage,
					 .Message = vHZ5011.Message,
					 .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"
					})
				Return lstMsgActions
			Case SubRoutines.HZ5011.eHZ5011Codes.Success
			Case Else
				lstMsgActions.Add(New Msg_Action With {
						 .Style = Msg_Action.MessageStyle.Critical_StandardMsg_AcknowledgeButtonOnly,
					 .Type = Msg_Action.MessageType.ModalErrorMessage,
					 .Message = vHZ5011.Message,
					 .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"
					})
				Return lstMsgActions
		End Select


		'HZ5010
		Dim ThereIsAComahCodeIssue As Boolean = False
		' This list and the two flags around it are passed to the combine step with their starting
		' values; nothing in this method changes them.
		Dim TOUnit_ComahCodesToSet As New List(Of String)
		Dim SetComahCodesOfTargetUnitsTrackedItemsSameAsUnits As Boolean = False

		' Every tracked item gathered from the sources is checked against the target before
		' anything is moved.
		Dim vHZ5010 As SubRoutines.HZ5010.ResponseMessage = Await CheckCompatibility(combineObject.ToStorageUnit.HZ_Unit, combineObject.gbWasteCompatibility, combineObject.gbAllowMixHazAndNonHaz, lstTrackedItems)
		If (vHZ5010.iStatusCode <> 0) Then
			lstMsgActions.Add(New Msg_Action With {
					.Style = Msg_Action.MessageStyle.Critical_StandardMsg_AcknowledgeButtonOnly,
					.Type = vHZ5010.iStatusCode,
					.Message = vHZ5010.sStatusMessage,
					.Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"
				})
			Return lstMsgActions
		End If

		' This is the only step that writes. It runs after every check above has passed.
		vHZ5010 = Await CombineWasteInSourceUnitsIntoTargetUnit(combineObject.SourceUnitsToCombine, combineObject.ToStorageUnit.HZ_Unit, TOUnit_IsEmpty, ThereIsAComahCodeIssue, TOUnit_ComahCodesToSet, SetComahCodesOfTargetUnitsTrackedItemsSameAsUnits, combineObject.ZoneToMoveEmptySourceUnitsToAfterCombine)
		If (vHZ5010.iStatusCode <> 0) Then
			lstMsgActions.Add(New Msg_Action With {
					.Style = Msg_Action.MessageStyle.Critical_StandardMsg_AcknowledgeButtonOnly,
					.Type = vHZ5010.iStatusCode,
					.Message = vHZ5010.sStatusMessage,
					.Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"
				})
			Return lstMsgActions
		End If

		If lstMsgActions.Count = 0 Then	 'Only ADD the following message if no other warning messages have been added along the way.
			lstMsgActions.Add(New Msg_Action With {
					.Style = Msg_Action.MessageStyle.Critical_StandardMsg_AcknowledgeButtonOnly,
					.Type = Msg_Action.MessageType.Information_OK,
					.Message = My.Resources.ResourcesNew.INFO_Waste_Combined_Successfully,
					.Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"
				})
		Else
			lstMsgActions.Add(New Msg_Action With {
					.Style = Msg_Action.MessageStyle.Critical_StandardMsg_AcknowledgeButtonOnly,
					.Type = Msg_Action.MessageType.Information_Warning,
					.Message = My.Resources.ResourcesNew.INFO_Waste_Combined_with_Warnings,
					.Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"
				})
		End If

		Return lstMsgActions
	End Function


	''' <summary>
	''' Stamps both the original and the current received date with the current UTC time on each
	''' tracking ID the store returns for the unit. Each record is saved with its own update, so an
	''' exception partway leaves the earlier records already saved. Exceptions come back as an Error
	''' cRetval carrying the exception message instead of being thrown.
	''' </summary>
	Public Async Function TrackingID_SetDateReceivedIfNotSetAlready(UnitID As String) As Task(Of cRetval)

		Try
			Dim lstOfTrackingIDs As New List(Of HZP_TrackingID)
			lstOfTrackingIDs = Await storeManager.TrackingidStore.GetTrackingIDWhereReceivedIfNotSetAlready(False, UnitID)

			For c = 0 To lstOfTrackingIDs.Count - 1
				lstOfTrackingIDs(c).HZ_OriginalDateReceived = DateTime.UtcNow
				lstOfTrackingIDs(c).HZ_CurrentDateReceived = DateTime.UtcNow

				Await storeManager.TrackingidStore.UpdateAsync(lstOfTrackingIDs(c))
			Next

			Return New cRetval(eRetval.Valid)

		Catch ex As Exception
			Return New cRetval(eRetval.Error, "Exception within 'frmHZ1006_A.TrackingID_SetDateReceivedIfNotSetAlready()'. Ex = " & ex.Message)
		End Try

	End Function


	''' <summary>
	''' For each tracked item, reads its waste code and original unit of measure through SQL, looks
	''' up the waste's lab-small code, and asks HZ5009 whether that waste may go into sStorageUnit.
	''' A failed lookup returns 999. The first non-zero HZ5009 code is returned as it stands. If
	''' every item passes, the last result is returned; an empty list returns the Success code with
	''' an empty message, because vHZ5009 starts that way.
	''' </summary>
	Public Async Function CheckCompatibility(sStorageUnit As String, PerformWasteSpecificCompatibilityCheck As Boolean, AllowMixHazAndNonHaz As Boolean, lstCombine As List(Of HZP_TrackingID)) As Task(Of SubRoutines.HZ5010.ResponseMessage)
		Dim hzWasteCode As String = ""
		Dim hzOriginalUOM As String = ""
		Dim sTrackedItem As String = ""
		Dim lstTIDS As New List(Of HZP_TrackingID)
		Dim vHZ5009 As New SubRoutines.HZ5009.ResultsOfRoutine
		' True only for the first item's HZ5009 call. It is set to False after each item passes,
		' so every later item is checked with it switched off.
		Dim DontAllow_NoImplemented As Boolean = True
		vHZ5009.ReturnCode = SubRoutines.HZ5009.eHZ5009.Success
		vHZ5009.Message = ""

		For Each trackingIDObject In lstCombine
			sTrackedItem = trackingIDObject.HZ_Trackingid.ToString()
			Dim sSQL As String = SQLs.Query.TrackedItem_DetermineWasteCode(sTrackedItem)
			' ExecuteScalar writes the looked-up value into hzWasteCode and returns False when the
			' lookup fails.
			If (IMECdb.ExecuteScalar(Of String)(sSQL, hzWasteCode, "U") = False) Then
				Return New SubRoutines.HZ5010.ResponseMessage() With {
					.iStatusCode = 999,
					.sStatusMessage = My.Resources.ResourcesNew.ERROR_Unable_to_Determine_Waste_Code
				}

			End If

			sSQL = SQLs.Query.TrackedItem_SelectField("HZ_OriginalUOM", sTrackedItem, SQLs.eTrackingID.HZP_TrackingID)
			If (IMECdb.ExecuteScalar(Of String)(sSQL, hzOriginalUOM, "U") = False) Then
				Return New SubRoutines.HZ5010.ResponseMessage() With {
					.iStatusCode = 999,
					.sStatusMessage = My.Resources.ResourcesNew.ERROR_Unable_to_Retrieve_Unit_of_Measure
				}
			End If

			Dim sLabSmallCode As String = ""

			mRetVal.r = cWasteMaster.GetStringField(hzWasteCode, cWasteMaster.eWasteMasterField.HZ_LabSmallCode, sLabSmallCode)
			If (mRetVal.r.IsValid() = False) Then
				Return New SubRoutines.HZ5010.ResponseMessage() With {
					.iStatusCode = 999,
					.sStatusMessage = My.Resources.ResourcesNew.ERROR_Unable_to_Determine_if_Lab_Smalls
				}
			End If

			Dim PerformLabSmallCompatibilityCheck As Boolean = False
			' A non-empty lab-small code turns on the lab-small compatibility check for this item
			' only, because the flag is declared anew for each item.
			If (sLabSmallCode <> "") Then
				PerformLabSmallCompatibilityCheck = True
			End If

			vHZ5009 = Await SubRoutines.HZ5009.CheckWasteCompatability(hzWasteCode, sStorageUnit, PerformLabSmallCompatibilityCheck, hzOriginalUOM, Globals.user.HZ_User, Globals.user.HZ_Site, PerformWasteSpecificCompatibilityCheck, AllowMixHazAndNonHaz, False, DontAllow_NoImplemented, False)
			' The Select has only a Case Else, so any non-zero code ends the loop and is passed
			' back as the status code.
			If (vHZ5009.ReturnCode <> 0) Then
				Select Case vHZ5009.ReturnCode
					Case Else
						Return New SubRoutines.HZ5010.ResponseMessage() With {
							.iStatusCode = vHZ5009.ReturnCode,
							.sStatusMessage = vHZ5009.Message
						}
				End Select
			End If

			DontAllow_NoImplemented = False
		Next trackingIDObject

		Return New SubRoutines.HZ5010.ResponseMessage() With {
			.iStatusCode = vHZ5009.ReturnCode,
			.sStatusMessage = vHZ5009.Message
		}
	End Function


	''' <summary>
	''' For each source, fetches its tracked items and skips the source if there are none. Otherwise
	''' it records a ContainersCombined row, moves the items into the target, flags the target dirty
	''' once, writes two history entries, analyses the source's hazard and can move the source to a
	''' zone. After the loop it reclassifies the target, sets its compliance date, reads its
	''' location, resets any empty sources and sets the target's age. A failure returns 999 or the
	''' callee's code at once; steps already done stay done.
	''' </summary>
	Private Async Function CombineWasteInSourceUnitsIntoTargetUnit(SourceUnits As List(Of Storage_Xref_Waste), TargetUnitID As String, TOUnit_IsEmpty As Boolean, ThereIsAComahCodeIssue As Boolean, TOUnit_ComahCodesToSet As List(Of String), SetComahCodesOfTargetUnitsTrackedItemsSameAsUnits As Boolean, ZoneToMoveSourceUnitsTo As HZP_Zone) As Task(Of SubRoutines.HZ5010.ResponseMessage)

		Dim lstWS5010_Response As New SubRoutines.HZ5010.ResponseMessage
		Dim lstTrackedItems As List(Of HZP_TrackingID) = Nothing
		Dim AnyTrackedItems As Boolean = False
		lstWS5010_Response.iStatusCode = 0
		Dim sMessage As String = ""
		' Stays True until the first source that has tracked items is processed, so the target is
		' flagged dirty at most once per call.
		Dim moveMessageSet As Boolean = True
		Dim trackingIDObjects As List(Of HZP_TrackingID) = Nothing

		Dim lstStorageUnits As New List(Of Storage_Xref_Waste)

		' These four values are not assigned in this method before being passed to both hazard
		' analyses.
		Dim hzQuantity As Short
		Dim hzOriginalUOM As String = ""
		Dim hzOriginalShipDate As String = ""
		Dim hzOriginalUseByDate As String = ""

		For Each sourceStorageUnit In SourceUnits
			Dim toComments As String

			' The list is cleared and refilled so the retrieval returns only the current source's
			' items.
			lstStorageUnits.Clear()
			lstStorageUnits.Add(sourceStorageUnit)

			If (modCommonFunctions.StorageUnit_RetrieveAllTrackedItemsInStorageUnits(lstStorageUnits, lstTrackedItems, AnyTrackedItems) = False) Then
				lstWS5010_Response.iStatusCode = 999
				lstWS5010_Response.sStatusMessage = My.Resources.ResourcesNew.ERROR_Combining_Tracked_Item_and_Storage_Unit
				trackingIDObjects = Nothing
				Return lstWS5010_Response
			End If

			' A source with no tracked items gets no combined record, no history entries, no
			' hazard analysis and no zone move.
			If (AnyTrackedItems = False) Then		 'There are no items to combine. Inventory records donot effect combining.
				Continue For
			End If

			Dim comma As String = ""
			Dim trackingIDObject As HZP_TrackingID
			' Builds a list for the history message; for items ab1 and cd2 it gives ('AB1',
			' 'CD2').
			toComments = "("
			For Each trackingIDObject In lstTrackedItems
				toComments += comma & "'" & trackingIDObject.HZ_Trackingid.ToUpper() & "'"
				comma = ", "
			Next trackingIDObject

			toComments += ")"

			Dim NewContainersCombined As New ContainersCombined
			NewContainersCombined.SourceContainer = sourceStorageUnit.HZ_Unit
			NewContainersCombined.TargetContainer = TargetUnitID

			' The combined record is inserted before the move, so if the move below fails, this
			' record remains.
			Await storeManager.ContainersCombinedStore.InsertAsync(NewContainersCombined)

			If (Await SQLs.Update.StorageUnit_CombineTrackedItemIntoTargetUnit(sourceStorageUnit.HZ_Unit, TargetUnitID) = False) Then
				lstWS5010_Response.iStatusCode = 999
				lstWS5010_Response.sStatusMessage = My.Resources.ResourcesNew.ERROR_Combining_Tracked_Item_and_Storage_Unit
				trackingIDObjects = Nothing
				Return lstWS5010_Response
			End If

			If (moveMessageSet = True) Then
				moveMessageSet = False

				If (Await SQLs.Update.StorageUnit_Dirty(Globals.user.HZ_Site, TargetUnitID) = False) Then
					lstWS5010_Response.iStatusCode = 999
					lstWS5010_Response.sStatusMessage = String.Format(My.Resources.ResourcesNew.ERROR_Flagging_Target_Unit_as_Dirty, TargetUnitID)
					trackingIDObjects = Nothing
					Return lstWS5010_Response
				End If
			End If

			sMessage = String.Format("Container ({0}) combined into ({1}). Waste Items = {2}", sourceStorageUnit.HZ_Unit, TargetUnitID, toComments)
			' The two history entries differ only in the fifth argument, first the target and then
			' the source, so the combine shows up in both units' history.
			Await SQLs.Insert.SystemActivity_CreateEntryInSystemHistoryTable("4", "", sourceStorageUnit.HZ_Unit, TargetUnitID, TargetUnitID, Globals.user.HZ_Site, sMessage)

			'Added below to create one system history entry for an entire unit. TFS #5932
			Await SQLs.Insert.SystemActivity_CreateEntryInSystemHistoryTable("4", "", sourceStorageUnit.HZ_Unit, TargetUnitID, sourceStorageUnit.HZ_Unit, Globals.user.HZ_Site, sMessage)

			'Compute and update compliance date applicable for the unit.
			lstWS5010_Response = Await SubRoutines.HZ5014.AnalyseStorageUnitHazard(cEnums.eTypeOfClassification.DontReClassify, sourceStorageUnit.HZ_Unit, hzQuantity, hzOriginalUOM, hzOriginalShipDate, hzOriginalUseByDate, cEnums.eIsSourceOrTarget.IsSource, Nothing, "")

			If (lstWS5010_Response.iStatusCode <> 0) Then
				Return lstWS5010_Response
			End If

			' This runs only when the caller supplies a zone. Each source that had tracked items
			' is moved there right after its items are combined.
			If (ZoneToMoveSourceUnitsTo IsNot Nothing) Then
				'TFS #5308 Supervisor is moving all containers to zone SAS
				'   Inventories in this zone are complete but containers are not all empty.

				Dim bMoved As Boolean = Await SQLs.Update.StorageUnit_Move(sourceStorageUnit.HZ_Unit, Globals.user.HZ_Site, ZoneToMoveSourceUnitsTo.HZ_Zone, "", "")
				If (bMoved = False) Then
					lstWS5010_Response.iStatusCode = 999
					lstWS5010_Response.sStatusMessage = String.Format("Unable to Move Container {0}.", sourceStorageUnit.HZ_Unit)
					trackingIDObjects = Nothing
					Return lstWS5010_Response
				End If

				sMessage = String.Format("Empty Container ({0}) moved from Zone ({1}) to Zone ({2} [{3}]) after having been combined into Container ({4}).", sourceStorageUnit.HZ_Unit, sourceStorageUnit.HZ_Zone, ZoneToMoveSourceUnitsTo.HZ_Description, ZoneToMoveSourceUnitsTo.HZ_Zone, TargetUnitID)
				Await cAuditing.cSystemHistory.RecordStorageUnitMovedBetweenZones(sourceStorageUnit.HZ_Unit, Globals.user.HZ_Site, sourceStorageUnit.HZ_Zone, ZoneToMoveSourceUnitsTo.HZ_Zone, sMessage)
			End If

		Next sourceStorageUnit

		' After the loop the target is analysed once with ReClassify, whereas each source was
		' analysed with DontReClassify.
		lstWS5010_Response = Await SubRoutines.HZ5014.AnalyseStorageUnitHazard(cEnums.eTypeOfClassification.ReClassify, TargetUnitID, hzQuantity, hzOriginalUOM, hzOriginalShipDate, hzOriginalUseByDate, cEnums.eIsSourceOrTarget.IsTarget, Nothing, "")
		If (lstWS5010_Response.iStatusCode <> 0) Then
			Return lstWS5010_Response
		End If

		' Only the first source in the list is compared with the target. An empty SourceUnits list
		' makes FirstOrDefault return Nothing, so at least one source is required.
		mRetVal.r = Await cUnit.SetUnitsComplianceDateToOldestComplianceDateBetweenTwoUnitsIncludingTrackedItems(TargetUnitID, SourceUnits.FirstOrDefault.HZ_Unit)
		If (mRetVal.r.IsValid() = False) Then
			lstWS5010_Response.iStatusCode = 999
			lstWS5010_Response.sStatusMessage = mRetVal.r.Message

			trackingIDObjects = Nothing
			Return lstWS5010_Response
		End If

		'TFS 6168 !!!!^
		Dim _sTargetLocation As String = ""
		' The target's location is read here because SetAgeForUnit needs it.
		mRetVal.r = cUnit.GetStringField(TargetUnitID, cUnit.eHZT_Storage_Units.HZ_Location, _sTargetLocation, SQLs.eStorageUnits.HZP_Storage_Units)
		If (mRetVal.r.IsValid() = False) Then
			lstWS5010_Response.iStatusCode = 999
			lstWS5010_Response.sStatusMessage = mRetVal.r.Message
			trackingIDObjects = Nothing
			Return lstWS5010_Response
		End If

		' Every source is visited, including those skipped earlier for having no items. Only an
		' error result stops the loop; any other result moves on to the next source.
		For Each sourceStorageUnit In SourceUnits
			'Set Unit Look to Pink if empty
			mRetVal.r = Await cUnit.ResetUnitIfEmpty(sourceStorageUnit.HZ_Unit, True, True)
			If (mRetVal.r.IsError() = True) Then
				lstWS5010_Response.iStatusCode = 999
				lstWS5010_Response.sStatusMessage = mRetVal.r.Message
				trackingIDObjects = Nothing
				Return lstWS5010_Response
			ElseIf (mRetVal.r.IsValid()) Then
			End If
		Next sourceStorageUnit

		'TFS 6168 !!!!
		mRetVal.r = Await SubRoutines.HZ5024.SetAgeForUnit(TargetUnitID, Globals.user.HZ_Site, Globals.user.HZ_Zone, _sTargetLocation, Nothing, True, Nothing)

		' The age is set with the signed-in user's site and zone together with the target's
		' location.
		If (mRetVal.r.IsValid() = False) Then
			lstWS5010_Response.iStatusCode = 999
			lstWS5010_Response.sStatusMessage = mRetVal.r.Message
			Return lstWS5010_Response
		End If

		' On success this still holds the target's hazard-analysis response, because the later
		' steps replace it only when they fail.
		Return lstWS5010_Response
	End Function

End Class
