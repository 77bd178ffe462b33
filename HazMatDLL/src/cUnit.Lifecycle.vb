' Moves storage units and their tracked items from the active tables to history, and handles a few
' smaller unit tasks: marking a unit clean, moving a unit's tracked items to another unit, and
' checking whether a unit exists with a report of any zone mismatch. Each method hands its
' database work to a helper under SQLs.Insert or SQLs.Update that returns a Boolean, and turns a
' False result into an error cRetval carrying a readable message. The archive method runs its
' steps in a fixed order: it gets a transaction group ID, copies units, copies tracked items,
' deletes active tracked items if asked, and finally deletes or clears active units. Two methods
' write their intermediate result into the shared mRetVal.r holder, so that value is overwritten
' by whichever call ran last.
Option Compare Text

Imports HazMatDLL.cProjectGlobals
Imports HazMatDLL.cEnums
Imports HazMatDLL.cCommon


Imports System.Threading.Tasks

Partial Public Class cUnit

#Region "Constants, Properties, Types, Enums and Variables"

    ''' <summary>
    ''' Enum that lists out all of the fields in the StorageUnits Database table.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum eHZT_Storage_Units
        ''' <summary>
        ''' Values are numbered from zero in the order they are declared, so HZ_Unit is 0 and
        ''' HZ_DateTimeDisposed is 53; inserting or reordering a member shifts the value of every
        ''' member after it.
        ''' </summary>
        HZ_Unit
        HZ_Site
        HZ_Zone
        HZ_Location
        HZ_UnitType
        HZ_InUnit
        HZ_TopUnit
        HZ_Tare
        HZ_TareUOM
        HZ_CleaningNeeded
        HZ_Clean
        HZ_TopHazard
        HZ_DateTimeCreated
        HZ_DateTimeCleaned
        HZ_DateTimeShipped
        HZ_DateTimeOldest
        HZ_DateTimeActive
        HZ_DateTimeMax
        HZ_DateTimeLastSeen
        HZ_DateTimeCompliance
        HZ_ComplianceDays
        HZ_Reference
        HZ_ShippingID
        HZ_DispositionID
        HZ_Seq
        HZ_DefaultDays
        HZ_DomesticWaste
        HZ_PercentLoadLimit
        HZ_LastWaste
        HZ_Color
        HZ_Serial
        HZ_Comments
        HZ_Manufacturer
        HZ_DateManufactured
        HZ_DateLastCertification
        HZ_DateNextCertification
        HZ_UnitStatus
        HZ_CertificationReference
        HZ_PlannedShippingID
        HZ_CubicSpace
        HZ_ComplianceTank
        HZ_MoveSignoffObtained
        HZ_MoveSignoffUser
        HZ_MaxTrackedItems
        HZ_MaxQty
        HZ_BusinessUnit
        HZ_WIMS_CurrentJobTicketNo
        HZ_DisposalRouteID
        HZ_ReceiptComment
        HZ_LotNumber
        HZ_Campaign
        HZ_IsDestroyed_YN
        HZ_DRCode
        HZ_DateTimeDisposed
    End Enum


    ''' <summary>
    ''' UpdateUnit is 0 and UpdateZone is 1; UpdateZone is the default for the DefaultSelection
    ''' parameter of ExistsOrCanResolveZoneAsync.
    ''' </summary>
    Public Enum eDefaultSelection
        UpdateUnit
        UpdateZone
    End Enum

#End Region       'Constants, Properties, Types, and Enums

#Region "Shared functions"

    ''' <summary>
    ''' Move all contents (all units and all tracked items) to history.  
    ''' </summary>
    ''' <param name="ArchiveMethod">Specifies the marker used to specify the data to send to the Archive database.</param>
    ''' <param name="ArchiveMethod_WhereValue">Specifies the marker value that specifies which data will be staged for archiving. 
    ''' This parameter is only used when the value of the ArchiveMethod parameter = eArchiveMethod.ByShippingID OR eArchiveMethod.ByTrackingID.</param>
    ''' <param name="ArchiveUnits">Value that specifies if we should take action to move (or not move) the unit data to the History Database.</param>
    ''' <param name="ArchiveTrackedItems">Value that specifies if we should take action to move (or not move) the tracked item data to the History Database.</param>
    ''' <param name="IsDisposalOfUnit">Value that specifies if these units are being sent to the History Database as part of a Disposal (True) or Shipment (false).</param>
    ''' <param name="IsShipmentOfUnit">Value that specifies if these units are being sent to the History Database as part of a Sipment (True) or Disposal (false).</param>
    ''' <param name="CheckAllSites">Value that specifies if we need to check through all sites to find the Storage Units.  Default value = False.</param>
    ''' <remarks></remarks>
    Public Async Shared Function MoveUnitsAndContentsToHistoryAsync(ByVal ArchiveMethod As eArchiveMethod, _
                                                               ByVal ArchiveMethod_WhereValue As String, _
                                                               ByVal ArchiveUnits As eArchiveAction_Units, _
                                                               ByVal ArchiveTrackedItems As eArchiveAction_TrackedItems, _
                                                               Optional ByVal IsDisposalOfUnit As Boolean = False, _
                                                               Optional ByVal IsShipmentOfUnit As Boolean = False, _
                                                               Optional ByVal CheckAllSites As Boolean = False _
                                                                    ) As Task(Of cRetval)


        Dim retval_s As String = ""
        Dim Context As String = ""
        Dim TheExtraDetails As String = ""

        ' Only ByDispositionID, ByShippingID and ByUnitID reach the archive steps; ByTrackingID
        ' and any other value return an error before an ID is generated or any table is touched.
        Select Case ArchiveMethod
            Case eArchiveMethod.ByTrackingID
                retval_s = "Moving Storage Unit(s) to History using the Tracking ID method is not supported."

                Return New cRetval(eRetval.Error, retval_s)

            Case eArchiveMethod.ByDispositionID, _
                 eArchiveMethod.ByShippingID, _
                 eArchiveMethod.ByUnitID

                ' Context is built once and added to every later error message so the caller can
                ' see which selector and value failed; for example, ByShippingID with "S100" gives
                ' "Archive Method = By Shipping ID (S100).".
                Select Case ArchiveMethod
                    Case eArchiveMethod.ByDispositionID
                        Context = String.Format("Archive Method = By Disposition ID ({0}).", ArchiveMethod_WhereValue) & TheExtraDetails
                    Case eArchiveMethod.ByShippingID
                        Context = String.Format("Archive Method = By Shipping ID ({0}).", ArchiveMethod_WhereValue) & TheExtraDetails
                    Case eArchiveMethod.ByUnitID
                        Context = String.Format("Archive Method = By Storage Unit ID ({0}).", ArchiveMethod_WhereValue) & TheExtraDetails
                End Select


                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                'This generates a new Transaction Group ID for this group of moves (that has been performed for these record Links) that have just be processed.
                'Then the "TransactionGroupID" is stamped on all of the updated rows in the the Tracked_Items and Storage_Units tables.
                'Also this "TransactionGroupID" is just a "marking" which is partial basis for a Delete of both the Active Tracked_Items and Storage_Units rows
                'that were marked with this "TransactionGroupID" when it was added to the History tables.  The actual "delete" will occur in a method that can
                'actually perform the Delete in either the Active and History database.
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Dim r As cClientNextIDs.NextIdsResult
                Dim TransactionGroupID As String = ""
                ' The new ID becomes the group stamp for every copied row; its result is also
                ' stored in mRetVal.r, and if it is not valid the method stops before anything is
                ' copied.
                r = Await cClientNextIDs.NextRecordKeyID(TransactionGroupID)
                TransactionGroupID = r.NextID
                mRetVal.r = r.retval

                If mRetVal.r.IsValid = False Then
                    retval_s = "Error generating a new (Transaction Group ID) value in order to copy Storage Unit(s) to History." & TheExtraDetails

                    Return New cRetval(eRetval.Error, retval_s)
                End If
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                Try

                    ' flagOK is reused to hold the outcome of each helper call in turn, and each
                    ' outcome is checked before the next step starts.
                    Dim flagOK As Boolean

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    flagOK = (Await SQLs.Insert.StorageUnits_CopyUnitsToHistory(ArchiveMethod, _
                                                                                ArchiveMethod_WhereValue, _
                                                                                TransactionGroupID, _
                                                                                CheckAllSites))

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    If Not flagOK Then
                        retval_s = String.Format("Error copying Storage Unit(s) to History. {0}", Context)
                        Return New cRetval(eRetval.Error, retval_s)
                    End If

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    flagOK = Await SQLs.Insert.TrackedItems_CopyTrackedItemsToHistory(ArchiveMethod, _
                                                                                      ArchiveMethod_WhereValue, _
                                                                                      TransactionGroupID)

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    If Not flagOK Then
                        retval_s = String.Format("Error copying Tracked Item(s) to History. {0}", Context)
                        Return New cRetval(eRetval.Error, retval_s)
                    End If


                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    If ArchiveTrackedItems = eArchiveAction_TrackedItems.MoveToHistoryAndRemoveMaster Then
                        flagOK = Await SQLs.Insert.TrackedItems_DeleteActiveTrackedItems(ArchiveMethod, ArchiveMethod_WhereValue)

                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        If Not flagOK Then
                            retval_s = String.Format("Error deleting the Active Tracked Item(s) that have just been copied to History. {0}", Context)

                            Return New cRetval(eRetval.Error, retval_s)
                        End If
                    End If


                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    If ArchiveUnits = eArchiveAction_Units.MoveToHistoryAndRemoveMaster_AllUnitTypes OrElse _
                       ArchiveUnits = eArchiveAction_Units.MoveToHistoryAndRemoveMaster_OnlyNonPermanentUnitTypes Then

                        ' The third argument tells the helper which of the two delete modes was
                        ' chosen: it is True for MoveToHistoryAndRemoveMaster_AllUnitTypes and
                        ' False for MoveToHistoryAndRemoveMaster_OnlyNonPermanentUnitTypes.
                        flagOK = Await SQLs.Insert.StorageUnits_DeleteActiveUnits(ArchiveMethod, _
                                                                                  ArchiveMethod_WhereValue, _
                                                                                  (ArchiveUnits = eArchiveAction_Units.MoveToHistoryAndRemoveMaster_AllUnitTypes), _
                                                                                  CheckAllSites)

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        If Not flagOK Then
                            retval_s = String.Format("Error deleting the Active Storage Unit(s) that have just been copied to History. {0}", Context)
                            Return New cRetval(eRetval.Error, retval_s)
                        End If

                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        If ArchiveUnits = eArchiveAction_Units.MoveToHistoryAndRemoveMaster_OnlyNonPermanentUnitTypes Then
                            If IsDisposalOfUnit OrElse IsShipmentOfUnit Then
                                flagOK = Await SQLs.Update.StorageUnits_ClearValues(ArchiveMethod, ArchiveMethod_WhereValue, True, "", "", "", IsDisposalOfUnit, IsShipmentOfUnit, IsDisposalOfUnit OrElse IsShipmentOfUnit, IsDisposalOfUnit)
                                If Not flagOK Then
                                    retval_s = String.Format("Error clearing values for the Active Storage Unit(s). {0}", Context)
                                    Return New cRetval(eRetval.Error, retval_s)
                                End If
                            End If

                        End If

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ElseIf ArchiveUnits = eArchiveAction_Units.MoveToHistoryAndClearActiveUnits Then
                        ' Here the active units are kept and their values are cleared with the
                        ' third argument set to False; when neither IsDisposalOfUnit nor
                        ' IsShipmentOfUnit is set, nothing is done to the units and the method
                        ' still returns Valid.
                        If IsDisposalOfUnit OrElse IsShipmentOfUnit Then
                            flagOK = Await SQLs.Update.StorageUnits_ClearValues(ArchiveMethod, ArchiveMethod_WhereValue, False, "", "", "", IsDisposalOfUnit, IsShipmentOfUnit, IsDisposalOfUnit OrElse IsShipmentOfUnit, IsDisposalOfUnit)
                            If Not flagOK Then
                                retval_s = String.Format("Error clearing values for the Active Storage Unit(s). {0}", Context)

                                Return New cRetval(eRetval.Error, retval_s)
                            End If
                        End If

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ElseIf ArchiveUnits = eArchiveAction_Units.MoveToHistoryAndClearActiveUnitsDisposalValues Then
                        ' This branch runs only for a disposal and always passes True, False,
                        ' False, False after the three empty strings, whatever IsShipmentOfUnit
                        ' holds.
                        If IsDisposalOfUnit Then
                            flagOK = Await SQLs.Update.StorageUnits_ClearValues(ArchiveMethod, ArchiveMethod_WhereValue, False, "", "", "", True, False, False, False)

                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            If Not flagOK Then
                                retval_s = String.Format("Error clearing values for the Active Storage Unit(s). {0}", Context)

                                Return New cRetval(eRetval.Error, retval_s)
                            End If
                        End If

                    End If

                    ' Reached after every requested step has succeeded; any ArchiveUnits value not
                    ' handled above skips all work on active units, so only the copies, and the
                    ' tracked item delete if it was chosen, have taken effect.
                    Return New cRetval(eRetval.Valid)

                Catch ex As Exception
                    ' An exception from any awaited helper ends up here; the message carries
                    ' Context and the exception text, and steps that already finished are not
                    ' reversed.
                    retval_s = String.Format("Exception within (cUnit.MoveUnitsAndContentsToHistory). {0} Ex = {1}", Context, ex.Message)
                    Return New cRetval(eRetval.Error, retval_s)

                End Try

            ' Catches enum values this method does not know about and rejects them without
            ' touching the database.
            Case Else
                retval_s = "Moving Storage Unit(s) to History by this unknown method is not supported."

                Return New cRetval(eRetval.Error, retval_s)
        End Select
    End Function


    ''' <summary>
    ''' Given a Unit ID, this marks that unit as "clean" ones all of the cleaning has been performed.
    ''' </summary>
    ''' <param name="Unit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Async Shared Function Storage_Unit_SetClean(ByVal Unit As String, Optional ByVal ActuallySetCleanFlagToBeClean As Boolean = True) As Task(Of cRetval)

        ' ActuallySetCleanFlagToBeClean is passed unchanged to the update helper; the error
        ' message below says "as clean" even when that flag is False.
        Dim flagOK As Boolean
        Dim retval_s As String = ""

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        flagOK = Await SQLs.Update.Storage_Unit_SetClean(Unit, ActuallySetCleanFlagToBeClean)

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Not flagOK Then
            retval_s = String.Format("Error setting the Unit ({0}) as clean.", Unit)
            Return New cRetval(eRetval.Error, retval_s)

        End If

        '''''''''''''''''''''''''''''''''''''''''''''''''''

        Return New cRetval(eRetval.Valid)

    End Function

    ''' <summary>
    ''' Moves the tracked items from FromUnit to ToUnit with a single update call. On failure it
    ''' formats a resource message using the trimmed FromUnit and ToUnit exactly as given; unlike
    ''' the methods around it, it does not write to mRetVal.r.
    ''' </summary>
    Public Async Shared Function TransferContents(ByVal FromUnit As String, _
                                                  ByVal ToUnit As String) As Task(Of cRetval)
        If Not Await SQLs.Update.TrackedItem_TransferTrackedItemsFromSourceUnitToTargetUnit(FromUnit, ToUnit) Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Moving_Contents_of_Unit_1_to_Unit_2, FromUnit.Trim, ToUnit))
        End If
        Return New cRetval(eRetval.Valid)

    End Function


    ''' <summary>
    ''' Calls ExistsAsync with the unit, site, zone and filters, then returns its result. When that
    ''' result is neither valid nor an error and a zone is reported back, it puts a zone-mismatch
    ''' note in front of the message.
    ''' </summary>
    Public Async Shared Function ExistsOrCanResolveZoneAsync(ByVal Unit As String, _
                                                        ByVal WhereSite As String, _
                                                        ByVal WhereZone As String, _
                                                        Optional ByVal WhereShipStatus As eShipStatus = eShipStatus.Unshipped, _
                                                        Optional ByVal WhereFillStatus As eFillStatus = eFillStatus.Any, _
                                                        Optional ByVal WhereQuanStatus As eQuanStatus = eQuanStatus.Any, _
                                                        Optional ByVal WhereInShipment As String = Nothing, _
                                                        Optional ByVal WhereAllIsClassified As Boolean = False, _
                                                        Optional ByVal DefaultSelection As eDefaultSelection = eDefaultSelection.UpdateZone, _
                                                        Optional ByVal PerformDisposalRouteCheck As Boolean = False _
                                    ) As Task(Of cRetval)

        ' Starts as Nothing and is read after ExistsAsync returns, so it is non-empty only when
        ' ExistsAsync fills it through that argument.
        Dim UnitUnexpectedZone As String = Nothing
        mRetVal.r = Await ExistsAsync(Unit, WhereSite, WhereZone, WhereShipStatus, WhereFillStatus, WhereQuanStatus, WhereInShipment, WhereAllIsClassified, UnitUnexpectedZone, Nothing, False, False)

        ' A valid or error result is returned unchanged; only results in any other state go on to
        ' the zone check.
        If mRetVal.r.IsValid OrElse mRetVal.r.IsError Then
            Return mRetVal.r
        End If

        If Not String.IsNullOrEmpty(UnitUnexpectedZone) Then
            ' A Nothing or whitespace-only message becomes "" so the prefix is followed by nothing
            ' extra; for example, zone "Z2 " with a blank message gives "**" plus the
            ' Zone_Mismatch text plus "** UnitUnexpectedZone Z2, ".
            If mRetVal.r.Message Is Nothing OrElse mRetVal.r.Message.Trim = "" Then mRetVal.r.Message = ""
            mRetVal.r.Message = "**" & My.Resources.ResourcesNew.Zone_Mismatch & "** UnitUnexpectedZone " & UnitUnexpectedZone.Trim & ", " & mRetVal.r.Message

            ' The status of the result is left as ExistsAsync set it; only its message has
            ' changed.
            Return mRetVal.r
        End If

        ' With no unexpected zone reported, the non-valid, non-error result from ExistsAsync is
        ' returned with its message unchanged.
        Return mRetVal.r
    End Function


#End Region


#Region "Manage the Complete Unit from Expected to Checked Out."

#End Region

End Class
