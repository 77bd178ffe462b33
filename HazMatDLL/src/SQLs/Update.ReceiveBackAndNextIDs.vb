' Re-creates a storage unit at a new site and zone from its latest history entry, and updates or
' deletes a client's next-ID row. Each function gets the IStoreManager from the Xamarin.Forms
' DependencyService, reads through one of its stores and then writes through the same store.
' Receiving a unit back inserts a new unit row. That row copies the unit's identity, physical and
' waste attributes from the history entry and clears its placement, containment, shipping and
' disposal fields. The next-ID functions find a row by client, ID type name and sequence, return
' False when there is none, and otherwise pass back the store's own result.
Imports MvvmHelpers
Imports HazMat.DataObjects
Imports HazMatDLL.Model
Imports Xamarin.Forms

Imports HazMat.Utils
Imports HazMat.DataStore.Abstractions

Namespace SQLs
Partial Public Module Update
    ''' <summary>
    ''' Two outcomes with VB's default numbering, so Accepted is 0 and Rejected is 1.
    ''' </summary>
    Public Enum RejectStatus
        Accepted
        Rejected
    End Enum

    ''' <summary>
    ''' Builds a fresh unit row at ReceiveSite/ReceiveZone with the given UnitStatus, based on the
    ''' last history entry for the unit. It returns True only after the insert has been awaited;
    ''' failures surface as exceptions rather than as False.
    ''' </summary>
    Public Async Function StorageUnit_ReceiveBack(UnitToReceiveBack As String, ReceiveSite As String, ReceiveZone As String, _
                                                  UnitStatus As String) As Task(Of Boolean)

        ' An IStoreManager implementation must be registered with DependencyService before this
        ' runs, since every following store call goes through it.
        Dim storeMgr = DependencyService.Get(Of IStoreManager)

        Dim units = Await storeMgr.StorageUnitHistoryStore.GetStorageUnitHistoryForUnit(UnitToReceiveBack)
        ' Whatever entry the history store returns last is treated as the unit's current state, so
        ' the store's ordering decides which history row is copied.
        Dim unit = units.Last
        ' Each nullable field goes through a text round trip: if the source value's ToString is
        ' empty, the field becomes Nothing; otherwise the text is parsed back. For example, a tare
        ' whose text is "12.5" becomes Decimal 12.5. ToString and Parse both use the current
        ' culture, and text that fails to parse throws out of the function before anything is
        ' inserted. Location, containing unit, top unit, top hazard, shipping, disposition,
        ' compliance and certification fields are cleared, so the unit arrives unplaced and not
        ' inside another unit. The destroyed flag is forced to "N" whatever the history said.
        Dim NewUnit As New HZP_Storage_Units With {.HZ_Unit = unit.HZ_Unit, .HZ_Site = ReceiveSite, _
                                                   .HZ_Zone = ReceiveZone, .HZ_Location = Nothing, _
                                                   .HZ_UnitType = unit.HZ_UnitType, .HZ_InUnit = Nothing, _
                                                   .HZ_TopUnit = Nothing, .HZ_Tare = If(unit.HZ_Tare.ToString = "", Nothing, _
                                                                                       New Decimal?(Decimal.Parse(unit.HZ_Tare.ToString))), _
                                                   .HZ_TareUOM = unit.HZ_TareUOM,
                                                   .HZ_CleaningNeeded = unit.HZ_CleaningNeeded, .HZ_Clean = unit.HZ_Clean, _
                                                   .HZ_TopHazard = Nothing, _
                                                   .HZ_DateTimeCreated = If(unit.HZ_DateTimeCreated.ToString = "", _
                                                                            Nothing, _
                                                                            New DateTime?(DateTime.Parse(unit.HZ_DateTimeCreated.ToString))), _
                                                   .HZ_DateTimeCleaned = If(unit.HZ_DateTimeCleaned.ToString = "", _
                                                                            Nothing, _
                                                                            New DateTime?(DateTime.Parse(unit.HZ_DateTimeCleaned.ToString))), _
                                                   .HZ_DateTimeShipped = Nothing, .HZ_DateTimeOldest = Nothing, _
                                                   .HZ_DateTimeActive = Nothing, _
                                                   .HZ_DateTimeMax = If(unit.HZ_DateTimeMax.ToString = "", _
                                                                            Nothing, _
                                                                            New DateTime?(DateTime.Parse(unit.HZ_DateTimeMax.ToString))), _
                                                   .HZ_DateTimeLastSeen = Nothing, .HZ_DateTimeCompliance = Nothing, _
                                                   .HZ_ComplianceDays = Nothing, .HZ_Reference = Nothing, _
                                                   .HZ_Shippingid = Nothing, .HZ_Dispositionid = Nothing, _
                                                   .HZ_Seq = If(unit.HZ_Seq.ToString = "", Nothing, New Short?(Short.Parse(unit.HZ_Seq.ToString))), _
                                                   .HZ_DefaultDays = If(unit.HZ_DefaultDays.ToString = "", Nothing, _
                                                                            New Decimal?(Decimal.Parse(unit.HZ_DefaultDays.ToString))), _
                                                   .HZ_DomesticWaste = unit.HZ_DomesticWaste, _
                                                   .HZ_PercentLoadLimit = If(unit.HZ_PercentLoadLimit.ToString = "", _
                                                                            Nothing, New Short?(Short.Parse(unit.HZ_PercentLoadLimit.ToString))), _
                                                   .HZ_LastWaste = unit.HZ_LastWaste, _
                                                    .HZ_Color = Nothing, .HZ_Serial = Nothing, _
                                                   .HZ_Comments = Nothing, .HZ_Manufacturer = Nothing, _
                                                   .HZ_DateManufactured = Nothing, .HZ_DateLastCertification = Nothing, _
                                                   .HZ_DateNextCertification = Nothing, .HZ_UnitStatus = UnitStatus, _
                                                   .HZ_CertificationReference = Nothing, _
                                                   .HZ_PlannedShippingid = unit.HZ_PlannedShippingid, _
                                                   .HZ_CubicSpace = If(unit.HZ_CubicSpace.ToString = "", Nothing, _
                                                                            New Decimal?(Decimal.Parse(unit.HZ_CubicSpace.ToString))), _
                                                   .HZ_ComplianceTank = unit.HZ_ComplianceTank, _
                                                   .HZ_MoveSignoffObtained = If(unit.HZ_MoveSignoffObtained.ToString = "", _
                                                                            Nothing, _
                                                                            New DateTime?(DateTime.Parse(unit.HZ_MoveSignoffObtained.ToString))), _
                                                    .HZ_MoveSignoffUser = unit.HZ_MoveSignoffUser, _
                                                    .HZ_MaxTrackedItems = If(unit.HZ_MaxTrackedItems.ToString = "", Nothing, _
                                                                            New Short?(Short.Parse(unit.HZ_MaxTrackedItems.ToString))), _
                                                    .HZ_MaxQty = If(unit.HZ_MaxQty.ToString = "", Nothing, _
                                                                            New Decimal?(Decimal.Parse(unit.HZ_MaxQty.ToString))), _
                                                    .HZ_BusinessUnit = Nothing, .HZ_WIMS_CurrentJobTicketNo = Nothing, .HZ_DisposalRouteid = Nothing, _
                                                    .HZ_ReceiptComment = Nothing, .HZ_LotNumber = Nothing, .HZ_Campaign = Nothing, _
                                                    .HZ_IsDestroyed_YN = "N", .HZ_DRCode = Nothing, .HZ_DateTimeDisposed = Nothing, _
                                                    .HZ_Material_Type = unit.HZ_Material_Type, .HZ_GPS = unit.HZ_GPS, _
                                                    .HZ_Percentage_Toxic = If(unit.HZ_Percentage_Toxic.ToString = "", Nothing, _
                                                                            New Decimal?(Decimal.Parse(unit.HZ_Percentage_Toxic.ToString))), _
                                                     .HZ_Percentage_VToxic = If(unit.HZ_Percentage_VToxic.ToString = "", Nothing, _
                                                                            New Decimal?(Decimal.Parse(unit.HZ_Percentage_VToxic.ToString))), _
                                                     .HZ_Percentage_Acrylo = If(unit.HZ_Percentage_Acrylo.ToString = "", Nothing, _
                                                                            New Decimal?(Decimal.Parse(unit.HZ_Percentage_Acrylo.ToString))), _
                                                     .HZ_Percentage_Methanol = If(unit.HZ_Percentage_Methanol.ToString = "", _
                                                                                    Nothing, _
                                                                            New Decimal?(Decimal.Parse(unit.HZ_Percentage_Methanol.ToString))), _
                                                     .HZ_Flammable_YN = unit.HZ_Flammable_YN, .HZ_EmptyUnit_YN = unit.HZ_EmptyUnit_YN, _
                                                     .HZ_WIMS_OriginalWasteProfileID = unit.HZ_WIMS_OriginalWasteProfileID, _
                                                     .HZ_WIMS_OriginalJobTicketNo = unit.HZ_WIMS_OriginalJobTicketNo, _
                                                     .HZ_BottomlessUnit_YN = unit.HZ_BottomlessUnit_YN, _
                                                      .HZ_DateLabelLastPrinted = If(unit.HZ_DateLabelLastPrinted.ToString = "", _
                                                                            Nothing, _
                                                                            New DateTime?(DateTime.Parse(unit.HZ_DateLabelLastPrinted.ToString))), _
                                                      .HZ_LabelLastPrintedBy = unit.HZ_LabelLastPrintedBy, _
                                                      .HZ_LoadVerified_ShippingID = unit.HZ_LoadVerified_ShippingID, _
                                                      .HZ_LoadVerified_Date = If(unit.HZ_LoadVerified_Date.ToString = "", _
                                                                            Nothing, _
                                                                            New DateTime?(DateTime.Parse(unit.HZ_LoadVerified_Date.ToString))), _
                                                      .HZ_LoadVerified_By = unit.HZ_LoadVerified_By
                                                               }
        ' The value InsertAsync returns is not examined. Reaching the next line only means that
        ' the awaited insert did not throw.
        Await storeMgr.StorageUnitStore.InsertAsync(NewUnit)
        Return True

    End Function

    ''' <summary>
    ''' Replaces only the HZ_NextID text of an existing next-ID row. It never creates a row.
    ''' </summary>
    Public Async Function Client_NextIDs_UpdateNextID(Client As String, IDType As cClientNextIDs.eIDType, Seq As Integer, NextID As String) As Task(Of Boolean)
        ' Uses the same DependencyService lookup as the receive-back function, so the same
        ' registration must exist.
        Dim storeMgr = DependencyService.Get(Of IStoreManager)
        ' The enum's member name, not its numeric value, is what the store matches on. Renaming a
        ' member of cClientNextIDs.eIDType therefore changes which rows are found.
        Dim ci = Await storeMgr.Client_NextIDsStore.GetNextIDsRow(Client, IDType.ToString, Seq)
        ' No matching row for this client, type name and Seq means nothing is written and the
        ' caller gets False.
        If ci Is Nothing Then Return False

        ' Every other column of the fetched row is sent back unchanged in the update.
        ci.HZ_NextID = NextID
        ' The store's own success flag is the result, so a failed update reports False just as a
        ' missing row does.
        Return Await storeMgr.Client_NextIDsStore.UpdateAsync(ci)

    End Function
End Module
''' <summary>
''' Holds the removal counterpart to the next-ID update, using the same lookup key.
''' </summary>
Public Module Delete


    ''' <summary>
    ''' Removes the next-ID row identified by client, ID type name and sequence. The key is the same
    ''' as in Client_NextIDs_UpdateNextID, so both functions always address the same row.
    ''' </summary>
    Public Async Function Client_NextIDs_Delete(Client As String, IDType As cClientNextIDs.eIDType, Seq As Integer) As Task(Of Boolean)
        ' The store manager must be registered with DependencyService before this call, as for the
        ' other functions here.
        Dim storeMgr = DependencyService.Get(Of IStoreManager)
        Dim ci = Await storeMgr.Client_NextIDsStore.GetNextIDsRow(Client, IDType.ToString, Seq)
        ' Deleting a row that does not exist is reported as False rather than raising an error, so
        ' repeated calls are harmless.
        If ci Is Nothing Then Return False

        ' The row object fetched above is what gets passed to RemoveAsync, and the store's boolean
        ' result is returned as is.
        Return Await storeMgr.Client_NextIDsStore.RemoveAsync(ci)

    End Function

End Module
End Namespace
