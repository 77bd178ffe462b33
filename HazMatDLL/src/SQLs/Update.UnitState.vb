Imports Xamarin.Forms

Namespace SQLs
Partial Public Module Update

    ''' <summary>
    ''' Activates a storage unit by setting the HZ_DateTimeActive to UtcNow. This should be called whenever a unit is first fed to from HazMat Mobile.
    ''' </summary>
    Public Async Function StorageUnit_Activate(ByVal sSite As String, ByVal sStorageUnit As String) As Task(Of Boolean)
        ' Activate a storage unit by setting the HZ_DateTimeActive to UtcNow 

        Dim storeManager = DependencyService.Get(Of HazMat.DataStore.Abstractions.IStoreManager)()
        ' The lookup is by unit string alone, and every record it returns is stamped, so several
        ' rows can become active at once.
        Dim units = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, sStorageUnit, False)

        Dim iCounter As Integer = 0
        ' The index loop re-evaluates Count() on each pass and reads each record through
        ' ElementAtOrDefault.
        While iCounter < units.Count()
            units.ElementAtOrDefault(iCounter).HZ_DateTimeActive = Date.UtcNow
            Await storeManager.StorageUnitStore.UpdateAsync(units.ElementAtOrDefault(iCounter))
            iCounter += 1
        End While

        ' True comes back whenever the loop finishes, including when no record matched and nothing
        ' was saved.
        Return True
    End Function

    Public Async Function Storage_Unit_SetClean(ByVal Unit As String, Optional ByVal ActuallySetCleanFlagToBeClean As Boolean = True) As Task(Of Boolean)
        ' Right now, all this function does is set the clean flag to Yes and clear various other fields
        Dim storeManager = DependencyService.Get(Of HazMat.DataStore.Abstractions.IStoreManager)()
        Dim RelevantUnits = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)
        Dim iCounter As Integer = 0
        While iCounter < RelevantUnits.Count()
            ' With the default of True the flag becomes "Y", and passing False gives "N". The date
            ' and compliance resets below happen either way.
            RelevantUnits.ElementAtOrDefault(iCounter).HZ_Clean = If(ActuallySetCleanFlagToBeClean = True, "Y", "N").ToString()
            RelevantUnits.ElementAtOrDefault(iCounter).HZ_DateTimeCleaned = Date.UtcNow
            ' Clearing the active, oldest, max, shipped and compliance values returns the unit to
            ' an unused state, while the cleaned and last seen times get the current UTC time.
            RelevantUnits.ElementAtOrDefault(iCounter).HZ_DateTimeActive = Nothing
            RelevantUnits.ElementAtOrDefault(iCounter).HZ_DateTimeOldest = Nothing
            RelevantUnits.ElementAtOrDefault(iCounter).HZ_DateTimeMax = Nothing
            RelevantUnits.ElementAtOrDefault(iCounter).HZ_DateTimeShipped = Nothing
            RelevantUnits.ElementAtOrDefault(iCounter).HZ_DateTimeCompliance = Nothing
            RelevantUnits.ElementAtOrDefault(iCounter).HZ_ComplianceDays = Nothing

            RelevantUnits.ElementAtOrDefault(iCounter).HZ_DateTimeLastSeen = Date.UtcNow

            Await storeManager.StorageUnitStore.UpdateAsync(RelevantUnits.ElementAtOrDefault(iCounter))
            iCounter += 1
        End While
        Return True
    End Function

    Public Async Function StorageUnits_ClearValues(ByVal ArchiveMethod As cEnums.eArchiveMethod,
                                                   ByVal ArchiveMethod_WhereValue As String,
                                                   ByVal PermanentUnitsOnly As Boolean,
                                                   Optional ByVal SiteToMoveTo As String = "",
                                                   Optional ByVal ZoneToMoveTo As String = "",
                                                   Optional ByVal UnitStatusToSet As String = "",
                                                   Optional ByVal ClearDisposalValues As Boolean = False,
                                                   Optional ByVal ClearShippingValues As Boolean = False,
                                                   Optional ByVal ClearBatchValues As Boolean = False,
                                                   Optional ByVal ClearDisposalRoute As Boolean = False) As Task(Of Boolean)

        Dim RelevantUnits = New List(Of HazMat.DataObjects.HZP_Storage_Units)
        Dim storeManager = DependencyService.Get(Of HazMat.DataStore.Abstractions.IStoreManager)()
        ' An ArchiveMethod not listed here returns False before anything is read or written.
        Select Case ArchiveMethod
            Case cEnums.eArchiveMethod.ByShippingID
                RelevantUnits = Await storeManager.StorageUnitStore.GetStorageUnitsByShipment(False, ArchiveMethod_WhereValue, False)
            Case cEnums.eArchiveMethod.ByUnitID
                RelevantUnits = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, ArchiveMethod_WhereValue, False)
            Case cEnums.eArchiveMethod.ByDispositionID
                RelevantUnits = Await storeManager.StorageUnitStore.GetStorageUnitsByDisposition(False, ArchiveMethod_WhereValue)
            Case Else
                Return False
        End Select

        If PermanentUnitsOnly = True Then
            ' Only keep units whose unit type is a permanent storage unit type

            Dim PermanentUnitTypes = Await storeManager.StorageUnitTypeStore.GetPermanentStorageUnitTypes()

            ' This join pairs each unit with each permanent type that has the same HZ_UnitType. If
            ' two type rows share that value, the unit appears twice in the list and is saved
            ' twice.
            RelevantUnits = (From unit In RelevantUnits
                             From type In PermanentUnitTypes
                             Where unit.HZ_UnitType = type.HZ_UnitType
                             Select unit).ToList()

        End If

        ' Changing either site or zone triggers the clear. For example, SiteToMoveTo "" with
        ' ZoneToMoveTo "Z1" gives True, so HZ_Location is cleared while HZ_Site stays as it was.
        Dim bClearLocationValue As Boolean = If(Not String.IsNullOrEmpty(SiteToMoveTo) OrElse Not String.IsNullOrEmpty(ZoneToMoveTo), True, False)

        For Each sURec In RelevantUnits
            ' These are things that everybody wants, no matter what
            If Not String.IsNullOrEmpty(SiteToMoveTo) Then sURec.HZ_Site = SiteToMoveTo
            If Not String.IsNullOrEmpty(ZoneToMoveTo) Then sURec.HZ_Zone = ZoneToMoveTo
            If Not String.IsNullOrEmpty(UnitStatusToSet) Then sURec.HZ_UnitStatus = UnitStatusToSet
            If bClearLocationValue = True Then sURec.HZ_Location = Nothing ' No location if you change the zone since locations are defined per zone
            If ClearShippingValues = True Then
                sURec.HZ_DateTimeShipped = Nothing
                sURec.HZ_Shippingid = Nothing
            End If
            If ClearDisposalRoute = True Then
                sURec.HZ_DisposalRouteid = Nothing
            End If
            ' Because this block also clears HZ_DisposalRouteid, ClearDisposalValues removes the
            ' route even when ClearDisposalRoute is False.
            If ClearDisposalValues = True Then
                sURec.HZ_Dispositionid = Nothing
                sURec.HZ_DRCode = Nothing
                sURec.HZ_DateTimeDisposed = Nothing
                sURec.HZ_DisposalRouteid = Nothing
            End If
            If ClearBatchValues = True Then
                sURec.HZ_LotNumber = Nothing
                sURec.HZ_Seq = Nothing
            End If

            ' Each unit is saved separately, after all of its selected changes have been applied.
            Await storeManager.StorageUnitStore.UpdateAsync(sURec)
        Next


        ' True comes back even when the filter or the lookup left no units to update.
        Return True
    End Function

End Module
End Namespace
