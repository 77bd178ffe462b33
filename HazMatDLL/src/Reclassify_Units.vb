' Reclassifies a batch of storage units to a new waste code and returns one outcome message per
' unit plus a closing summary. ReclassifyUnits walks the units in order and awaits
' ReclassifyUnitAsync for each, which may reset the waste start date, recalculates age, then
' updates waste code data according to the selection and classify modes, records audit history and
' re-analyses hazard. Every failure inside a unit becomes a Msg_Action tagged with that unit's ID
' instead of being thrown, so later units still run. The logging context is written to shared
' static fields on FENDELIOModelClass before any unit is touched.
Imports Xamarin.Forms
Imports HazMat.DataStore.Abstractions
Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports HazMatDLL.SubRoutines
Imports HazMatDLL.SubRoutines.HZ5010

Public Class Reclassify_Units

    ''' <summary>
    ''' Returns the per-unit messages in input order followed by one summary, so the list holds one
    ''' more entry than there are units.
    ''' </summary>
    Public Async Function ReclassifyUnits(ReclassifyUnitsObject As ReclassifyUnitObject, user As HZT_Users) As Task(Of List(Of Msg_Action))
        Dim ReturnMessages As New List(Of Msg_Action)
        ' Static logging context is set once here and stays shared by every call made during the
        ' loop below.
        FENDELIOModelClass.LogController = "ReclassifyUnits"
        FENDELIOModelClass.ControllerMethod = "POST"

        ' Units are processed one at a time; each unit's work finishes before the next starts.
        For Each unit In ReclassifyUnitsObject.reclassifiedUnits

            ReturnMessages.Add(Await ReclassifyUnitAsync(unit, ReclassifyUnitsObject, user))

        Next
        'Return Success if no issues in messages array
        If ReturnMessages.Where(Function(m) m.Type <> 0).Count = 0 Then
            ' Any message whose Type is zero counts as no issue; an empty unit list also lands
            ' here because no message has a nonzero Type.
            ReturnMessages.Add(New Msg_Action With {.Style = M.Msg_Style.NonModal,
                                                    .Type = M.Msg_Type.colInfo,
                                                    .Message = "All Units Reclassified Successfully",
                                                        .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        Else
            ' The warning is added after the per-unit messages, and the entries whose Type is
            ' nonzero show which units need attention.
            ReturnMessages.Add(New Msg_Action With {.Style = M.Msg_Style.NonModal,
                                                    .Type = M.Msg_Type.colWarning,
                                             .Message = "Some Units May Not have been Reclassified.",
                                                        .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        End If

        Return ReturnMessages
    End Function


    ''' <summary>
    ''' Runs the steps for one unit and returns at the first failing step; changes made by steps
    ''' that already finished stay in place.
    ''' </summary>
    Public Shared Async Function ReclassifyUnitAsync(Unit As Storage_Xref_Waste, ReclassifyUnitsObject As ReclassifyUnitObject, user As HZT_Users) As Task(Of Msg_Action)
        Dim ret As Msg_Action

        Try

            Dim SQLStatement As String = ""

            Dim mRetVal As cRetval

            'Reset the Waste Start Date if the Set Waste Date Checkbox was Checked
            If ReclassifyUnitsObject.gbSetWasteDate = True Then
                ' In Unit selection mode the date is set through cTrackedItem, in any other mode
                ' through cUnit; both are keyed by the unit ID.
                If ReclassifyUnitsObject.gsWasteSelectionMode = HZ5024.eWasteSelectionMode.Unit Then
                    mRetVal = Await cTrackedItem.SetOriginalDateAsync(Unit.HZ_Unit, ReclassifyUnitsObject.WasteDate)
                Else
                    mRetVal = Await cUnit.SetOriginalDateAsync(Unit.HZ_Unit, ReclassifyUnitsObject.WasteDate)
                End If

                ' A failed result is passed on with the callee's own Type and Message.
                If mRetVal.IsValid = False Then
                    ret = New Msg_Action With {.Style = M.Msg_Style.NonModal,
                                                    .ErrorTargetID = Unit.HZ_Unit,
                                                    .Type = mRetVal.Type,
                                                    .Message = mRetVal.Message,
                                                        .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"}
                    Return ret
                End If
            End If

            'Recalculate Unit Age and Waste Expiration Date
            mRetVal = Await HZ5024.SetAgeForUnit(Unit.HZ_Unit, user.HZ_Site, Unit.HZ_Zone, "", "", False, Nothing)
            ' Age is recalculated for every unit, whether or not the waste date was reset above.
            If mRetVal.IsValid = False Then
                ret = New Msg_Action With {.Style = M.Msg_Style.NonModal,
                                                .ErrorTargetID = Unit.HZ_Unit,
                                                .Type = mRetVal.Type,
                                                .Message = mRetVal.Message,
                                                    .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"}
                Return ret
            End If

            ' This flag is only set inside the BySearch, non-FullDetails branch; in other modes it
            ' stays False, so the hazard analysis at the end depends on gbOnlyUpdateUnit alone.
            Dim gbSingleContaminantSelected As Boolean = False
            If ReclassifyUnitsObject.gsWasteSelectionMode = HZ5024.eWasteSelectionMode.BySearch Then

                'Check if there are more than 1 contaminant in the unit if so do not update the contaminant
                If ReclassifyUnitsObject.gsClassifyMode <> HZ5024.eClassifyMode.FullDetails Then
                    Dim lCount As Integer = 0
                    ' A count of zero tracked items is treated as a single contaminant; if the
                    ' count call fails the flag stays False and the multi-item path is taken.
                    mRetVal = cUnit.CountTrackedItemsInUnit(Unit.HZ_Unit, lCount)
                    If mRetVal.IsValid = True Then
                        If lCount = 0 Then
                            gbSingleContaminantSelected = True
                        End If

                    End If

                    'Get the Waste Code or Intensity Of Current and New Waste Streams
                    If ReclassifyUnitsObject.gbOnlyUpdateUnit = True Or gbSingleContaminantSelected = True Then
                        Dim UNNumberList As List(Of HZP_XRef_Waste_UNNumbers) = Nothing
                        Dim strUN As String = ""
                        ' Single quotes in the target waste code are doubled before being placed
                        ' in the query text, e.g. O'X becomes O''X; a failed query returns a
                        ' warning for this unit.
                        If IMECdb.ExecuteQuery(String.Format("SELECT HZ_UNNumber FROM HZP_XRef_Waste_UNNumbers WHERE HZ_Waste = '{0}'", Replace(ReclassifyUnitsObject.ToWasteCode.HZ_Waste, "'", "''")), UNNumberList, "U") = False Then
                            SQLStatement = String.Format("Classify Unit (cHZ2088) - There was an error retrieving the UN Number for the Waste Code ({0}).", ReclassifyUnitsObject.ToWasteCode.HZ_Waste)
                            ret = New Msg_Action With {.Style = M.Msg_Style.NonModal,
                                                       .ErrorTargetID = Unit.HZ_Unit,
                                                       .Type = M.Msg_Type.colWarning,
                                                       .Message = SQLStatement,
                                                       .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"}

                            Return ret
                        End If
                        ' Only the first UN number row is used; with no rows strUN stays empty and
                        ' that empty value is what gets written as the top hazard.
                        If Not UNNumberList Is Nothing Then
                            If UNNumberList.Count > 0 Then
                                strUN = UNNumberList(0).HZ_UNNumber.ToString
                            End If
                        End If

                        'Update the Waste Code of the Storage Unit 
                        Dim _storageUnitStore As IStoreManager = DependencyService.Get(Of IStoreManager)(DependencyFetchTarget.GlobalInstance)

                        ' Storage unit rows for this unit come from the global IStoreManager
                        ' instance registered with the dependency service.
                        Dim message As IEnumerable(Of HZP_Storage_Units) = Await _storageUnitStore.StorageUnitStore.GetStorageUnitsByUnit(False, Unit.HZ_Unit, False)
                        Dim storageList As List(Of HZP_Storage_Units) = message

                        Dim i As Integer = 0
                        ' Each row gets the new last waste code and UN number and is saved
                        ' separately; an exception part way through goes to the Catch block,
                        ' leaving earlier rows already updated.
                        While i < storageList.Count
                            storageList(i).HZ_LastWaste = ReclassifyUnitsObject.ToWasteCode.HZ_Waste
                            storageList(i).HZ_TopHazard = strUN
                            Await _storageUnitStore.StorageUnitStore.UpdateAsync(storageList(i))
                            i += 1
                        End While

                    Else
                        'Set the New Waste Code as the Waste Code for all Tracked Items that are Over 0 Volume
                        mRetVal = Await cUnit.SetWasteCodeForAllItems(Unit.HZ_Unit, ReclassifyUnitsObject.ToWasteCode.HZ_Waste)
                        ' This path runs when neither only-update nor single-contaminant applies,
                        ' and applies the new code to the unit's tracked items instead of its
                        ' storage rows.
                        If mRetVal.IsValid() = False Then
                            ret = New Msg_Action With {.Style = M.Msg_Style.NonModal,
                                                            .ErrorTargetID = Unit.HZ_Unit,
                                                            .Type = mRetVal.Type,
                                                            .Message = mRetVal.Message,
                                                                .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"}
                            Return ret
                        End If

                    End If
                End If

                ' Audit history is recorded for BySearch units in non-FullDetails mode after
                ' either update path has succeeded.
                If ReclassifyUnitsObject.gsClassifyMode <> HZ5024.eClassifyMode.FullDetails Then
                    'Audit History
                    mRetVal = Await cAuditing.cSystemHistory.RecordStorageUnitReclassified(Unit.HZ_Unit, ReclassifyUnitsObject.ToWasteCode.HZ_Waste, user.HZ_Site, "")
                    If mRetVal.IsValid() = False Then
                        ret = New Msg_Action With {.Style = M.Msg_Style.NonModal,
                                                        .ErrorTargetID = Unit.HZ_Unit,
                                                        .Type = mRetVal.Type,
                                                        .Message = mRetVal.Message,
                                                            .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"}
                        Return ret
                    End If
                End If
            End If


            ' Hazard analysis runs only when the full tracked-item path applied, meaning neither
            ' only-update nor single-contaminant, and the classify mode is not FullDetails.
            If ReclassifyUnitsObject.gbOnlyUpdateUnit = False And gbSingleContaminantSelected = False Then
                If ReclassifyUnitsObject.gsClassifyMode <> HZ5024.eClassifyMode.FullDetails Then
                    Dim rtn As ResponseMessage = Await cUnit.AnalyseUnitHazard(cEnums.eTypeOfClassification.ReClassify, Unit.HZ_Unit, Nothing, Nothing, cEnums.eIsSourceOrTarget.NotSpecified, Nothing, "")
                    ' Any nonzero status code is treated as failure and is copied directly into
                    ' the message Type.
                    If rtn.iStatusCode <> 0 Then
                        ret = New Msg_Action With {.Style = M.Msg_Style.NonModal,
                                                    .ErrorTargetID = Unit.HZ_Unit,
                                                        .Type = rtn.iStatusCode,
                                                        .Message = rtn.sStatusMessage,
                                                        .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"}
                        Return ret
                    End If
                End If
            End If
        Catch Ex As Exception
            ' Any exception in the steps above is reported as a warning carrying the exception
            ' text, so the batch loop keeps going.
            ret = New Msg_Action With {.Style = M.Msg_Style.NonModal,
                                            .ErrorTargetID = Unit.HZ_Unit,
                                            .Type = M.Msg_Type.colWarning,
                                            .Message = Ex.Message,
                                                .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"}
            Return ret
        End Try

        ' Reached only when no step returned early; the result is a colNormal message for this
        ' unit.
        ret = New Msg_Action With {.Style = M.Msg_Style.NonModal,
                                        .ErrorTargetID = Unit.HZ_Unit,
                                                        .Type = M.Msg_Type.colNormal,
                                                        .Message = "Unit Reclassified Successfully",
                                                        .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"}
        Return ret


    End Function


End Class
