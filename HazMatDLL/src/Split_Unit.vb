Imports HazMat.DataObjects.HelperObjects.Enums
Imports HazMat.GenEnums

Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports HazMat.DataStore.Abstractions
Imports HazMat.Utils.Helpers._StaticMethods

Imports Xamarin.Forms
Imports HazMat.Contents.cContent._StaticMethods
Imports HazMat.cTrackedItem._StaticMethods
Imports HazMat.cAuditing.cSystemHistory._SystemHistoryStaticMethods
Public Class Split_Unit

	Private SizeComparison_FromUnit_ToUnit As cEnums.eUnitSizeComparison

	'EG: If the [Unit] is 15% of the size of the [Unit Type], then set this to [15].
	Private PercentageDifferenceInUnitSize As Decimal = 0

	Private AllWasteInUnitBeingSplitIsQuantified As Boolean

	Private UnitWasteInfo_AtWasteLevel As List(Of modCommonFunctions.cUnitWasteInfo_AtWasteLevel) = Nothing
	Private UnitWasteInfo_AtTrackedItemLevel As List(Of modCommonFunctions.cUnitWasteInfo_AtTrackedItemLevel) = Nothing
	'This is used to return which unit type of Measurement that all the Qty estimates in the Unit have been measured in.
	Private ReturnedUOM_IfIsEstimateOfQuantifiedWaste As String = ""

	'This is the total of the product of the qty proportions added up.
	'ALWAYS Calculate this value in terms of the Unit Type of the requested qty to transact. IE: The Shipping UOM of the Waste OR the special Unit types (IE: 'Percentage')
	Private my_dCurrentTotalQtyInUnitInRequiredUOM As Decimal = 0

	Private my_sToWasteZone As String = ""

	''' <summary>
	''' Works out how the FROM and TO unit sizes compare, then gets the unit's waste inventory with
	''' the qty ratios for the requested split. It returns the first invalid result from a lookup,
	''' and an Error result if the size comparison throws.
	''' </summary>
	Private Function GetTotalQtyForStorageUnit(splitObject As SplitObject, QtyToTransactIsPercentageEstimate As Boolean, ByVal RequestedUOM As String, ByVal StorageUnit As String,
	  ByVal QtyToTransact As Decimal?,
	  ByRef TotalQtyInRequestedUOM As Decimal, ByRef UnitWasteInfo_AtWasteLevel As List(Of modCommonFunctions.cUnitWasteInfo_AtWasteLevel),
	  ByRef UnitWasteInfo_AtTrackedItemLevel As List(Of modCommonFunctions.cUnitWasteInfo_AtTrackedItemLevel), ByRef AllWasteInUnitIsQuantified As Boolean,
	  ByRef ReturnedUOM_IfIsEstimateOfQuantifiedWaste As String) As cRetval

		Dim sMessage As String = ""

		' These are class-level fields, so they are reset on every call. Otherwise the size result
		' of an earlier split on this instance would carry into this one.
		SizeComparison_FromUnit_ToUnit = cEnums.eUnitSizeComparison.SameSize
		PercentageDifferenceInUnitSize = 0

		Dim sTargetUnitType As String = ""
		' When auto-generating, the target unit may not exist yet, so its type must come from
		' ToStorageUnitType rather than from a unit object.
		If splitObject.gbAutoGenStorageUnit = True Then		'In this circumstance, the ToUnitID might not even exists yet. It is most likely just a Unit ID to be created in the future when the user selects to, and creates, it.
			sTargetUnitType = splitObject.ToStorageUnitType.HZ_UnitType
		Else
			sTargetUnitType = splitObject.ToStorageUnitObject.HZ_UnitType
		End If

		'Skip comparing the Unit Sizes if the FROM and TO Unit Types specified are the same.
		If splitObject.FromStorageUnitObject.HZ_UnitType.ToUpper().Trim() <> sTargetUnitType.ToUpper().Trim() Then
			Try
				'------------------------------------------------------------------------------------------------------------
				'-- This section will compare the Max Qty of the 2 Storage Unit Types (if specified) to determine the relative sizes of the Units.
				'------------------------------------------------------------------------------------------------------------
				Dim oResults_6 As Object = Nothing

				Dim dcFromUnit_MaxQty As Decimal = 0
				Dim dcToUnitType_MaxQty As Decimal = 0

				Dim bHasContinueProcessing As Boolean = False
				mRetVal.r = cUnitTypes.GetField(splitObject.FromStorageUnitObject.HZ_UnitType, cUnitTypes.eHZT_Storage_Unit_Types.HZ_MaxQty, oResults_6)
				If mRetVal.r.IsValid Then
					If oResults_6 IsNot Nothing Then
						bHasContinueProcessing = True
						dcFromUnit_MaxQty = CDec(oResults_6)
					End If
				Else
					Return mRetVal.r
				End If

				' The TO type is only looked up when the FROM type returned a max qty. If either
				' max qty is missing, the comparison stays SameSize with a percentage of 0.
				If bHasContinueProcessing = True Then
					oResults_6 = Nothing

					bHasContinueProcessing = False
					mRetVal.r = cUnitTypes.GetField(sTargetUnitType.ToUpper().Trim(), cUnitTypes.eHZT_Storage_Unit_Types.HZ_MaxQty, oResults_6)
					If mRetVal.r.IsValid Then
						If oResults_6 IsNot Nothing Then
							bHasContinueProcessing = True
							dcToUnitType_MaxQty = CDec(oResults_6)
						End If
					Else
						Return mRetVal.r
					End If
				End If

				'If this is true, then most likely, both the Units have interchangeable Unit Types which share the same MaxQty value (the same amount of space!).
				If bHasContinueProcessing = True AndAlso dcFromUnit_MaxQty <> dcToUnitType_MaxQty Then
					If dcFromUnit_MaxQty > dcToUnitType_MaxQty Then
						SizeComparison_FromUnit_ToUnit = cEnums.eUnitSizeComparison.FromUnitIsBiggerThanToUnit
					Else
						SizeComparison_FromUnit_ToUnit = cEnums.eUnitSizeComparison.ToUnitIsBiggerThanFromUnit
					End If

					If dcToUnitType_MaxQty > 0 Then
						' Ratio of the FROM type's max qty to the TO type's, as a percent rounded
						' to 6 places. EG: FROM max 200, TO max 1000 gives 20. It stays 0 when the
						' TO max qty is 0, so there is no division by zero.
						PercentageDifferenceInUnitSize = Math.Round(dcFromUnit_MaxQty / dcToUnitType_MaxQty * 100, 6)
					End If
				End If
				'------------------------------------------------------------------------------------------------------------
			Catch ex As Exception
				sMessage = "Exception within [HZ1014.GetTotalQtyForStorageUnit()]. Ex = " & ex.Message
				Return New cRetval(eRetval.Error, sMessage)
			End Try
		End If

		' The size comparison and percentage are passed on so quantities can be scaled between
		' units of different sizes. This call fills every ByRef output, including the per-waste
		' and per-tracked-item lists used by the transfer loop.
		mRetVal.r = StorageUnit_GetInventoryOfWasteInUnit_WithQtyRatios(QtyToTransactIsPercentageEstimate, RequestedUOM, StorageUnit, QtyToTransact,
			SizeComparison_FromUnit_ToUnit,
		   PercentageDifferenceInUnitSize, UnitWasteInfo_AtWasteLevel, TotalQtyInRequestedUOM, UnitWasteInfo_AtTrackedItemLevel, AllWasteInUnitIsQuantified,
		   ReturnedUOM_IfIsEstimateOfQuantifiedWaste,
		   SQLs.eTrackingID.HZP_TrackingID)

		If mRetVal.r.IsValid = False Then
			Return mRetVal.r
		End If

		Return New cRetval(eRetval.Valid)
	End Function

	''' <summary>
	''' Splits the FROM unit into the TO unit, creating the TO unit first when auto-generating. A
	''' failure before or during the copy of tracked items returns straight away with one message.
	''' Failures in later bookkeeping steps only add a warning, and processing continues to the
	''' final summary message.
	''' </summary>
	Public Async Function SplitUnit(splitObject As SplitObject, user As HZT_Users) As Task(Of List(Of Msg_Action))

		Dim msgs As New List(Of Msg_Action)

		Dim sMessage As String = ""

		'------------------------------------------------------------------------------------------------------------------------
		' Determine which Zone to set the [To] Unit (even for new Unit Id's that do not exist yet) wherein the System won't do a Zone check in Validation Checks.
		'------------------------------------------------------------------------------------------------------------------------
		If splitObject.gsToWasteZone <> "" Then		'Note: [gsToWasteZone] = the Waste Zone of the Waste to pre-select when done a SPLIT FROM.
			my_sToWasteZone = splitObject.gsToWasteZone
		Else
			If user.HZ_Zone.Trim = "" Then		'This should NEVER occur!!!!!! But just in case... Zone should be set by now....
				my_sToWasteZone = splitObject.FromStorageUnitObject.HZ_Zone
			Else
				If user.HZ_Zone.Trim = splitObject.FromStorageUnitObject.HZ_Zone Then
					my_sToWasteZone = user.HZ_Zone.Trim
				Else
					Dim sZone_Targets As String = ""
					mRetVal.r = cZone.GetStringField(user.HZ_Site, user.HZ_Zone, cZone.eHZT_Zone.HZ_Description, sZone_Targets)
					If mRetVal.r.IsValid() = False Then
						msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
						Return msgs
					End If
					' Each option reads "zone - description". The answer is matched against these
					' same strings, so they must stay identical to what is passed to the action
					' sheet.
					sZone_Targets = user.HZ_Zone & " - " & sZone_Targets

					Dim sZone_Source As String = ""
					mRetVal.r = cZone.GetStringField(user.HZ_Site, splitObject.FromStorageUnitObject.HZ_Zone, cZone.eHZT_Zone.HZ_Description, sZone_Source)
					If mRetVal.r.IsValid = False Then
						msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
						Return msgs
					End If
					sZone_Source = splitObject.FromStorageUnitObject.HZ_Zone & " - " & sZone_Source

					sMessage = String.Format("Zone Mismatch - Select the Zone for the Target Unit.", sZone_Targets, sZone_Source)

					Dim answer = Await HazMat.Utils.Helpers.Globals.App.MainPage.DisplayActionSheet(sMessage, My.Resources.ResourcesNew.Cancel, Nothing, sZone_Targets, sZone_Source)

					' A dismissed sheet can give Nothing, which is handled the same as Cancel.
					If answer = My.Resources.ResourcesNew.Cancel Or answer Is Nothing Then
						sMessage = "User aborted operation due to Zone issue."
						mRetVal.r = New cRetval(eRetval.Invalid, sMessage)
						msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
						Return msgs

					ElseIf answer = sZone_Targets Then
						my_sToWasteZone = user.HZ_Zone

					ElseIf answer = sZone_Source Then
						my_sToWasteZone = splitObject.FromStorageUnitObject.HZ_Zone

					Else
						sMessage = "Unknow Response Could not Deterine Zone."
						mRetVal.r = New cRetval(eRetval.Invalid, sMessage)
						msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
						Return msgs
					End If

				End If
			End If

		End If
		'------------------------------------------------------------------------------------------------------------------------

		mRetVal.r = IsAllowedAtTargetSiteZone(cEnums.eTypeOfTrackedItem.StorageUnit, True, True, splitObject.gbDisposalRouteCheck, False, False, False, False, "", "", splitObject.FromUnit, "", "", "", "", "", user.HZ_Site, splitObject.FromStorageUnitObject.HZ_Zone)
		If mRetVal.r.IsError() Then
			msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
			Return msgs
		Else
			If mRetVal.r.IsInvalid() Then
				mRetVal.r.Message = mRetVal.r.PrefixWith("Operation cannot be performed." & vbCrLf & vbCrLf).Message
				msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
				Return msgs
			End If
		End If

		Dim iRowsAffected As Integer = 0
		Dim ltrackingIDs As List(Of HZP_TrackingID) = Nothing
		'Modify the Storage Unit having Waste Inventory
		Dim oTrackingIDFieldsToGet As New cTrackedItem.TrackingIDFieldList
		oTrackingIDFieldsToGet.Add(cTrackedItem.eHZT_TrackingID.HZ_TrackingID)
		oTrackingIDFieldsToGet.Add(cTrackedItem.eHZT_TrackingID.HZ_Unit)
		oTrackingIDFieldsToGet.Add(cTrackedItem.eHZT_TrackingID.HZ_Qty)
		oTrackingIDFieldsToGet.Add(cTrackedItem.eHZT_TrackingID.HZ_Waste)
		oTrackingIDFieldsToGet.Add(cTrackedItem.eHZT_TrackingID.HZ_RevenuePerUOM)
		oTrackingIDFieldsToGet.Add(cTrackedItem.eHZT_TrackingID.HZ_BusinessUnit)
		oTrackingIDFieldsToGet.Add(cTrackedItem.eHZT_TrackingID.HZ_WIMS_OriginalJobTicketNo)
		oTrackingIDFieldsToGet.Add(cTrackedItem.eHZT_TrackingID.HZ_WIMS_CurrentJobTicketNo)
		oTrackingIDFieldsToGet.Add(cTrackedItem.eHZT_TrackingID.HZ_WIMS_PreviousJobTicketNo)
		oTrackingIDFieldsToGet.Add(cTrackedItem.eHZT_TrackingID.HZ_DisposalRouteID)
		oTrackingIDFieldsToGet.Add(cTrackedItem.eHZT_TrackingID.HZ_ReceiptComment)
		' A Nothing FromUnit is treated as empty, and single quotes are doubled so the value stays
		' inside the SQL literal.
		mRetVal.r = cTrackedItem.GetRows(ltrackingIDs, oTrackingIDFieldsToGet, "HZ_Unit='" & If(splitObject.FromUnit, "").Replace("'", "''") & "'", "", SQLs.eTrackingID.HZP_TrackingID)
		If mRetVal.r.IsValid() = False Then
			msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
			Return msgs
		Else
			' The Unit to leave should have the existing remaining waste inventory in only 1 Tracked Item.
			Dim oTrackingID_Residue As HZP_TrackingID = ltrackingIDs(0)
			Dim UnitToLeave_NewResidualQty_OriginalUnitOfMeasure As Decimal = 0

			'Get the Qty of the Waste in the Unit if it is a classified type of waste.
			Dim RequestedUOM As String = ""
			Dim UnitToLeave_NewResidualQty_RequestedUOM As Decimal = 0
			' The residual quantity is only summed when tagging. It uses the waste master UOM when
			' all waste is quantified, and the unquantified sum otherwise.
			If splitObject.gbIsTaggingItemsInUnit = True Then
				Dim UnitWasteQuantifiedStatus As eUnitWasteQuantifiedStatus
				mRetVal.r = cUnit.Unit_WhatIsQuantifiedStatusOfWasteInUnit(splitObject.FromUnit, UnitWasteQuantifiedStatus)
				If mRetVal.r.IsValid() = False Then
					msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
					Return msgs
				Else
					If UnitWasteQuantifiedStatus = eUnitWasteQuantifiedStatus.Quantified Then
						mRetVal.r = cWasteMaster.GetStringField(oTrackingID_Residue.HZ_Waste, cWasteMaster.eWasteMasterField.HZ_UOM, RequestedUOM)
						If mRetVal.r.IsValid() = False Then
							msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
							Return msgs
						Else
							mRetVal.r = cUnit.SumQuantified(splitObject.FromUnit, RequestedUOM, UnitToLeave_NewResidualQty_OriginalUnitOfMeasure)
							If mRetVal.r.IsValid() = False Then
								msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
								Return msgs
							End If
						End If
					Else
						mRetVal.r = cUnit.SumUnquantified(splitObject.FromUnit, UnitToLeave_NewResidualQty_OriginalUnitOfMeasure)
						If mRetVal.r.IsValid() = False Then
							msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
							Return msgs
						End If
					End If
				End If
				If iRowsAffected <> 0 Then
					UnitToLeave_NewResidualQty_RequestedUOM = UnitToLeave_NewResidualQty_OriginalUnitOfMeasure / iRowsAffected
				End If
			End If

			If splitObject.gbAutoGenStorageUnit = True Then
				Dim oNextIDs = Await cClientNextIDs.NextStorageUnitID(splitObject.ToUnit, splitObject.ToStorageUnitType.HZ_UnitType)
				If oNextIDs.retval.IsValid() = False Then
					msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(oNextIDs.retval.Type), .Message = oNextIDs.retval.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
					Return msgs
				End If

				' ToUnit is overwritten with the generated ID, so every later step (copies, dirty
				' flag, compliance date, classification) acts on the new unit.
				splitObject.ToUnit = oNextIDs.NextID
				Dim gs_UnitLocked As String = "N"
				Dim gsUnitKey As String = ""
				Dim gsUnitPickUpKey As String = ""

				' The new unit is created unlocked, in the zone chosen above.
				mRetVal.r = Await cUnit.CreateUnit(oNextIDs.NextID, user.HZ_Site, my_sToWasteZone, splitObject.gsToStorageLocation, splitObject.ToStorageUnitType.HZ_UnitType, gs_UnitLocked, gsUnitPickUpKey, gsUnitKey, oTrackingID_Residue.HZ_BusinessUnit, oTrackingID_Residue.HZ_WIMS_CurrentJobTicketNo, oTrackingID_Residue.HZ_DisposalRouteid, oTrackingID_Residue.HZ_ReceiptComment, "", "")
				If mRetVal.r.IsValid() = False Then
					msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
					Return msgs
				End If

				' The unit already exists at this point, so a history failure is only a warning.
				mRetVal.r = Await cAuditing.cSystemHistory.RecordStorageUnitCreated(splitObject.ToUnit, user.HZ_Site, "")
				If mRetVal.r.IsValid() = False Then
					msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
				End If
			End If

			' Record each of the Tracked Items which must be transferred from the "FROM Unit" to the "TO Unit".
			' NOTE:
			'	1) This is done even if the "From unit" will have qty zeroed out.
			'
			' Once transferred.....Zero the Qty that is transferred from from the old Unit Tracked Item.
			Dim sNewTrackingID_ForWasteInToUnit As String = ""

			Dim bHasSetNewUnitDirty As Boolean = False

			If splitObject.gbIsTaggingItemsInUnit = False Then
				' SplitType 1 means SplitQty is a percentage estimate rather than an amount.
				Dim bQtyToTransact_IsPercentageEstimate = (splitObject.SplitType = 1)
				' The total is reset before the call because the field is class-level.
				my_dCurrentTotalQtyInUnitInRequiredUOM = 0
				mRetVal.r = GetTotalQtyForStorageUnit(splitObject, bQtyToTransact_IsPercentageEstimate, splitObject.UOM.HZ_UOM, splitObject.FromUnit, splitObject.SplitQty,
					   my_dCurrentTotalQtyInUnitInRequiredUOM, UnitWasteInfo_AtWasteLevel, UnitWasteInfo_AtTrackedItemLevel, AllWasteInUnitBeingSplitIsQuantified, ReturnedUOM_IfIsEstimateOfQuantifiedWaste)
				If mRetVal.r.IsValid() = False Then
					msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
					Return msgs

				ElseIf splitObject.UOM.HZ_UOM.Trim().ToUpper() <> cSysParams.HZ_PercentageUOM().Trim().ToUpper() AndAlso splitObject.SplitQty > my_dCurrentTotalQtyInUnitInRequiredUOM Then
					msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(eRetval.Invalid), .Message = "The quantity to split is greater than the quantity of the Storage Unit.", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
					Return msgs
				End If
				' The flag is armed just before the loop so the TO unit is flagged dirty once, on
				' the first copied item. If no item matches, the unit is never flagged.
				bHasSetNewUnitDirty = True

				' **************************************************************
				' * Start the transfer of the tracked items in the from  unit
				' * into the tracked items in the to unit.
				' **************************************************************
				For Each aUnitWasteInfo_AtWasteLevel In UnitWasteInfo_AtWasteLevel		' For each Waste ....

					For Each cUnitWasteInfo_AtTrackedItemLevel As cUnitWasteInfo_AtTrackedItemLevel In UnitWasteInfo_AtTrackedItemLevel			' For each Tracked Item ...

						' Tracked items are paired with their waste entry by waste code. Only
						' matching pairs are transferred.
						If (cUnitWasteInfo_AtTrackedItemLevel.WasteCode = aUnitWasteInfo_AtWasteLevel.WasteCode) Then

							' Generate new tracking id for the record.
							Dim gsTrackingIDPK = Await cClientNextIDs.NextTrackingID(sNewTrackingID_ForWasteInToUnit)
							If gsTrackingIDPK.retval.IsValid() = False Then
								msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(gsTrackingIDPK.retval.Type), .Message = gsTrackingIDPK.retval.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
								Return msgs
							Else
								sNewTrackingID_ForWasteInToUnit = gsTrackingIDPK.NextID
							End If

							'New record.
							If Await SQLs.Insert.TrackingID_CopyRecord(cUnitWasteInfo_AtTrackedItemLevel.TrackingID, sNewTrackingID_ForWasteInToUnit, splitObject.ToUnit, cUnitWasteInfo_AtTrackedItemLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit.Value, splitObject.FromUnit, cUnitWasteInfo_AtTrackedItemLevel.TrackingID) = False Then
								sMessage = $"Failed to create a new Tracked Item in the TO Storage Unit from the original Tracked Item ({cUnitWasteInfo_AtTrackedItemLevel.TrackingID}) in the FROM Storage Unit."
								msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(eRetval.Invalid), .Message = sMessage, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
								Return msgs
							End If

							' Set the Unit as dirty (once only done for any number of new Tracked Items created for the Unit transferred into it.)
							If bHasSetNewUnitDirty = True Then
								bHasSetNewUnitDirty = False
								If Await SQLs.Update.StorageUnit_Dirty(user.HZ_Site, splitObject.ToUnit) = False Then
									sMessage = $"There was an error flagging the Target Unit ({splitObject.ToUnit}) as dirty."
									msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(eRetval.Invalid), .Message = sMessage, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
									Return msgs
								End If
							End If

							' UPDATE THE OLD TRACKED ITEM - WASTE QTY CONTAINED IN THE FROM UNIT. SO IT CAN BE ZERO OUT YET LEAVE THE UNIT FOR MULTIPLE SPLITS AND FRACTION SPLIT.
							If Await SQLs.Update.TrackedItem_Update(cUnitWasteInfo_AtTrackedItemLevel.TrackingID, cUnitWasteInfo_AtTrackedItemLevel.QtyOfThisTrackedItem_OriginalUOM - cUnitWasteInfo_AtTrackedItemLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit.Value) = False Then
								sMessage = $"Failed to update the quantity of the original Tracked Item ({cUnitWasteInfo_AtTrackedItemLevel.TrackingID}) in the FROM Storage Unit."
								msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(eRetval.Invalid), .Message = sMessage, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
								Return msgs
							End If

							' Set the description for the ACTIVITY (get descrip first)
							If AllWasteInUnitBeingSplitIsQuantified = True Then
								If bQtyToTransact_IsPercentageEstimate = True Then

									sMessage = String.Format("A Qty of ({0}%) was split from Unit ({1}) to Unit ({2}). Old Tracked Item - (ID: {3}, Qty Before: {4}{5}, Qty After: {6}{5}). New Tracked Item - (ID: {7}, Qty: {8}{5}).", splitObject.SplitQty.ToString().Trim(), splitObject.FromUnit, splitObject.ToUnit, cUnitWasteInfo_AtTrackedItemLevel.TrackingID, cUnitWasteInfo_AtTrackedItemLevel.QtyOfThisTrackedItem_OriginalUOM, aUnitWasteInfo_AtWasteLevel.ShippingUOM, Math.Round(cUnitWasteInfo_AtTrackedItemLevel.QtyOfThisTrackedItem_OriginalUOM - cUnitWasteInfo_AtTrackedItemLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit.Value, 6).ToString(), sNewTrackingID_ForWasteInToUnit, cUnitWasteInfo_AtTrackedItemLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit.Value.ToString())

								Else
									sMessage = String.Format("A Qty of ({0}{1}) was split from Unit ({2}) to Unit ({3}). Old Tracked Item - (ID: {4}, Qty Before: {5}{6}, Qty After: {7}{6}). New Tracked Item - (ID: {8}, Qty: {9}{6}).", splitObject.SplitQty.ToString().Trim(), splitObject.UOM.HZ_UOM, splitObject.FromUnit, splitObject.ToUnit, cUnitWasteInfo_AtTrackedItemLevel.TrackingID, cUnitWasteInfo_AtTrackedItemLevel.QtyOfThisTrackedItem_OriginalUOM, aUnitWasteInfo_AtWasteLevel.ShippingUOM, Math.Round(cUnitWasteInfo_AtTrackedItemLevel.QtyOfThisTrackedItem_OriginalUOM - cUnitWasteInfo_AtTrackedItemLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit.Value, 6).ToString(), sNewTrackingID_ForWasteInToUnit, cUnitWasteInfo_AtTrackedItemLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit.Value.ToString())
								End If

							Else
								Select Case SizeComparison_FromUnit_ToUnit
									Case cEnums.eUnitSizeComparison.SameSize
										sMessage = String.Format("A Qty of ({0}%) was split from Unit ({1}) to Unit ({2}). Both Units are the same size. Old Tracked Item - (ID: {3}, Qty Before: {4}%, Qty After: {5}%). New Tracked Item - (ID: {6}, Qty: {7}%).", splitObject.SplitQty.ToString().Trim(), splitObject.FromUnit, splitObject.ToUnit, cUnitWasteInfo_AtTrackedItemLevel.TrackingID, cUnitWasteInfo_AtTrackedItemLevel.QtyOfThisTrackedItem_OriginalUOM, Math.Round(cUnitWasteInfo_AtTrackedItemLevel.QtyOfThisTrackedItem_OriginalUOM - cUnitWasteInfo_AtTrackedItemLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit.Value, 6).ToString(), sNewTrackingID_ForWasteInToUnit, cUnitWasteInfo_AtTrackedItemLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit.Value.ToString())

									Case Else
										' The FROM-to-TO size ratio is included, EG: "The FROM
										' Unit is (20%) the size of the TO Unit".
										sMessage = String.Format("A Qty of ({0}%) was split from Unit ({1}) to Unit ({2}). The FROM Unit is ({3}%) the size of the TO Unit. Old Tracked Item - (ID: {4}, Qty Before: {5}%, Qty After: {6}%). New Tracked Item - (ID: {7}, Qty: {8}%).", splitObject.SplitQty.ToString().Trim(), splitObject.FromUnit, splitObject.ToUnit, PercentageDifferenceInUnitSize.ToString(), cUnitWasteInfo_AtTrackedItemLevel.TrackingID, cUnitWasteInfo_AtTrackedItemLevel.QtyOfThisTrackedItem_OriginalUOM, Math.Round(cUnitWasteInfo_AtTrackedItemLevel.QtyOfThisTrackedItem_OriginalUOM - cUnitWasteInfo_AtTrackedItemLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit.Value, 6).ToString(), sNewTrackingID_ForWasteInToUnit, cUnitWasteInfo_AtTrackedItemLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit.Value.ToString())
								End Select
							End If

							' Add Activity
							If Await SQLs.Insert.SystemActivity_CreateEntryInSystemHistoryTable("9", sNewTrackingID_ForWasteInToUnit, splitObject.FromUnit, splitObject.ToUnit, my_dCurrentTotalQtyInUnitInRequiredUOM, splitObject.SplitQty, splitObject.ToUnit, user.HZ_Site, sMessage) = False Then
								sMessage = "Error recording the Combination to the System Activity file."
								msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(eRetval.Invalid), .Message = sMessage, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
							End If

						End If		' If: Correct Tracked Item at the top of the (replication) Waste for the transfer.
					Next
				Next
			End If

			' This runs whether or not items were transferred above, and it affects both units.
			mRetVal.r = Await cUnit.SetUnitsComplianceDateToOldestComplianceDateBetweenTwoUnitsIncludingTrackedItems(splitObject.ToUnit, splitObject.FromUnit)
			If mRetVal.r.IsValid() = False Then
				msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
			End If

			' The UNIT IS LEFT ON THE SITE TO FILL UP WITH FURTHER WASTE, ... BUT THE OLD WASTE REMAINING IN THIS UNIT CAN STILL BE SPLIT (WHEN ALL WASTE IN THIS UNIT RECORD OF [HZT_Units]) IS BEING SPLIT
			'   AND, THE OLD WASTE REMAINING IN THIS UNIT CAN ALSO BE SPLIT AGAIN.......BUT UNTIL THEN THE UNIT MUST REMAIN ON THE SITE WHICH IS MORE LIKELY (TO BE IN THE EMBANKMENT STORAGE AREA.)
			' <-- HOWEVER, IS THE UNIT HAS ZERO QTY IN A SPLIT OFF ANOTHER UNIT (WITH ALL OF THE SAME OR PREVIOUS WASTE FROM THE ORIGINAL UNIT NOW ZERO) OR THE UNTI IS TO BE REMOVED FROM THE SITE FOREVER (AS IN A FINAL DISPOSAL UNIT), ALSO REMOVE
			'   THE UNIT ID FROM THE UNITS FILE. 
			' SO, IF EXPECTING THAT [IsDocumentingWasteStausChangesToTrackedItem] in [HZ1010] is tagging the [HZT_Units Record -> Unit]'s tracked items, don't remove the [HZT_Unit Record -> Unit ID] from [HZT_Units] table using the procedure below
			'   until this [HZ1014] FINISHES tagging the [HZT_Units Record -> Unit Record]'s tracked items. 
			' <-- Since a Unit in a maybe left un-empty in a case where there is still waste in the [FROM Unit (record from the [HZT_Units] table)] to keep splitting into several TO units (more than 1 time (for FRACTIONAL splits), the Deleting of a 
			'   [FROM Unit Record] [Unit ID] should NOT be done until this routine splits ALL THE WASTE AT ALL WASTE LEVELS IN THE FROM UNIT RECORD.
			mRetVal.r = Await cUnit.ResetUnitIfEmpty(splitObject.FromUnit, False, True)
			If mRetVal.r.IsValid() = False Then
				msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
			End If

			' An existing target is always reclassified. A new unit gets Classify only when it
			' holds at most one distinct waste, or when no list is returned.
			Dim ClassificationType As cEnums.eTypeOfClassification = cEnums.eTypeOfClassification.ReClassify
			If splitObject.gbAutoGenStorageUnit = True Then		'--- If a new unit was created, there could be multiple TO wastes (as new wastes) which will require a classification of the unit....only if the From Unit is a Quantified Waste. If it is an Unquantified waste type, the just filter through the data and tag the ID on the new unit with the Unquantified waste.
				Dim ltrackingIDs_WithExpectionToWastes As List(Of HZP_TrackingID) = Nothing
				mRetVal.r = cUnit.GetDistinctWastes(splitObject.ToUnit, ltrackingIDs_WithExpectionToWastes)
				If mRetVal.r.IsValid() = False Then
					msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(mRetVal.r.Type), .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
				Else
					If ltrackingIDs_WithExpectionToWastes Is Nothing OrElse ltrackingIDs_WithExpectionToWastes.Count = 1 Then		'= 1 if 2+ Tracked Items of same Waste and/or After filtering, only 1 Waste Type exists in the [HZT_Units Record -> Unit ID]
						ClassificationType = cEnums.eTypeOfClassification.Classify		'If only 1 Waste Type exists in the [HZT_Units Record -> Unit ID], then do a Classify [HZT_Units Record -> Unit ID]
					End If
				End If
				If ltrackingIDs_WithExpectionToWastes IsNot Nothing Then
					ltrackingIDs_WithExpectionToWastes.Clear()
					ltrackingIDs_WithExpectionToWastes = Nothing
				End If
			End If
			' A failed hazard analysis is reported as a warning only.
			Dim objResponse As SubRoutines.HZ5010.ResponseMessage = Await cUnit.AnalyseUnitHazard(ClassificationType, splitObject.ToUnit, Nothing, Nothing, cEnums.eIsSourceOrTarget.IsTarget, Nothing, "")
			If objResponse.iStatusCode <> eRetval.Valid Then
				msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(objResponse.iStatusCode), .Message = objResponse.sStatusMessage, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
			End If

			' The global user's zone takes the zone chosen for the target, and this happens even
			' when there are warnings.
			HazMat.Utils.Helpers.Globals.user.HZ_Zone = my_sToWasteZone
			' Any message added so far is a warning, so the summary becomes "Succeeded With
			' Warnings" with an Invalid type. The summary is always the last entry.
			If msgs.Count = 0 Then
				msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(eRetval.Valid), .Message = "Split Successfully", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
			Else
				msgs.Add(New Msg_Action With {.Style = guiMsgTypeStyle.MsgBox, .Type = CInt(eRetval.Invalid), .Message = "Split Succeeded With Warnings.", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
			End If
			Return msgs
		End If
	End Function

	''' <summary>
	''' Stamps both received dates on the tracked items the store returns for the unit. Each row is
	''' saved on its own, so rows updated before an exception keep their new dates. The exception is
	''' returned as an Error result.
	''' </summary>
	Public Async Function TrackingID_SetDateReceivedIfNotSetAlready(UnitID As String) As Task(Of cRetval)

		Try
			Dim oTrackingID_List As New List(Of HZP_TrackingID)
			Dim store As IStoreManager = DependencyService.Get(Of IStoreManager)()
			' The cast requires the store to return a List of HZP_TrackingID.
			oTrackingID_List = CType(Await store.TrackingidStore.GetTrackingIDWhereReceivedIfNotSetAlready(False, UnitID), List(Of HZP_TrackingID))

			For intRowCount As Integer = 0 To oTrackingID_List.Count - 1

				' These are two separate UtcNow calls, so the original and current dates can
				' differ by a few ticks.
				oTrackingID_List.Item(intRowCount).HZ_OriginalDateReceived = DateTime.UtcNow()
				oTrackingID_List.Item(intRowCount).HZ_CurrentDateReceived = DateTime.UtcNow()
				Await store.TrackingidStore.UpdateAsync(oTrackingID_List.Item(intRowCount))

			Next

			Return New cRetval(eRetval.Valid)
		Catch ex As Exception
			Return New cRetval(eRetval.Error, "Exception within 'frmHZ1006_A.TrackingID_SetDateReceivedIfNotSetAlready()'. Ex = " & ex.Message)
		End Try
	End Function

End Class
