' Marks storage units and tracked items with a disposition. Each function fetches its records
' through the IStoreManager resolved from the Xamarin.Forms DependencyService, changes fields in
' memory, then awaits one UpdateAsync per record in sequence. If a later update throws, records
' already written stay changed and the exception reaches the caller. Each function returns True
' once its loop ends, even when nothing was found. The functions share no state and none calls
' another, so callers choose the order.
Imports HazMat.DataStore.Abstractions
Imports Xamarin.Forms
Imports HazMat.Utils
Imports HazMat.DataObjects
Imports System.Threading.Tasks


Namespace SQLs
Partial Public Module Update

    ''' <summary>
    ''' Sets HZ_IsDestroyed_YN to Y on units holding DispositionID whose HZ_UnitType matches a type
    ''' returned by GetNonPermanentStorageUnitTypes. Units of any other type are left as they are.
    ''' </summary>
    Public Async Function StorageUnit_SetDestroyedIfNonPermanentUnitType_ByDispositionID(DispositionID As String) As Task(Of Boolean)
        Dim str As String = $"SELECT * FROM HZP_Storage_Units WHERE HZ_DispositionID = '{DispositionID}' AND HZ_UnitType IN ( SELECT HZ_UnitType FROM HZP_Storage_Unit_Types WHERE (HZ_PermanentUnit IS NULL OR HZ_PermanentUnit <> 'Y'))"
        Dim storeManager = DependencyService.Get(Of IStoreManager)()
        Dim unitsToDestroy = Await storeManager.StorageUnitStore.GetStorageUnitsByDisposition(False, DispositionID)
        Dim listUnitsToDestroy As List(Of HZP_Storage_Units) = unitsToDestroy
        Dim permanentUnitTypes As List(Of HZP_Storage_Unit_Types)
        permanentUnitTypes = Await storeManager.StorageUnitTypeStore.GetNonPermanentStorageUnitTypes()
        ' SelectMany pairs every unit with every type, and Where keeps the pairs with equal
        ' HZ_UnitType, acting as an inner join. For example, 3 units and 2 types give 6 pairs, and
        ' a unit matching one entry survives once. A unit matching two entries with the same
        ' HZ_UnitType is yielded, and updated, twice. The query is lazy and runs inside the loop
        ' below.
        Dim listOfUnitstoDestroy As Global.System.Collections.Generic.IEnumerable(Of HZP_Storage_Units) = listUnitsToDestroy.SelectMany(Function(unit) permanentUnitTypes, Function(unit, unitType) New With {unit, unitType}).Where(Function(b) b.unit.HZ_UnitType = b.unitType.HZ_UnitType).Select(Function(b) b.unit)
        For Each unit As HZP_Storage_Units In listOfUnitstoDestroy
            unit.HZ_IsDestroyed_YN = "Y"
            Await storeManager.StorageUnitStore.UpdateAsync(unit)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Applies the disposition to each unit returned for sStorage. When DisposalZoneToMoveUnitTo is
    ''' omitted, HZ_Zone is left as it was.
    ''' </summary>
    Public Async Function StorageUnit_SetDispositionID_ByStorageUnit(sSite As String, sStorage As String, sDispositionID As String, DRCode As String, Optional DisposalZoneToMoveUnitTo As String = "") As Task(Of Boolean)
        Dim str As String = $"SELECT * FROM HZP_Storage_Units WHERE HZ_Site = '{sSite}' AND HZ_Unit = '{sStorage}'"
        Dim storeManager = DependencyService.Get(Of IStoreManager)()
        Dim listOfStorageUnits As New List(Of HZP_Storage_Units)
        Dim storageUnits = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, sStorage, False)
        listOfStorageUnits = storageUnits
        For Each storageUnit As HZP_Storage_Units In listOfStorageUnits
            storageUnit.HZ_Dispositionid = sDispositionID
            storageUnit.HZ_DRCode = DRCode
            ' UtcNow is read once per unit, so units in one call may get slightly different
            ' disposal times.
            storageUnit.HZ_DateTimeDisposed = DateTime.UtcNow
            ' In Visual Basic, Nothing compares equal to an empty string, so passing Nothing also
            ' leaves HZ_Zone unchanged.
            If DisposalZoneToMoveUnitTo <> "" Then storageUnit.HZ_Zone = DisposalZoneToMoveUnitTo
            Await storeManager.StorageUnitStore.UpdateAsync(storageUnit)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Applies DispositionID and DRCode to every record that GetTrackingID returns for TrackingID,
    ''' and stamps HZ_ShipDispDate with the current UTC time, read per record.
    ''' </summary>
    Public Async Function TrackedItem_SetDispositionID_ByTrackingID(TrackingID As String, DispositionID As String, DRCode As String) As Task(Of Boolean)
        Dim str As String = $"SELECT * FROM HZP_TrackingID WHERE HZ_TrackingID = '{TrackingID}' OR HZ_OriginalPhantom = '{TrackingID}'"
        Dim storeManager = DependencyService.Get(Of IStoreManager)()
        Dim listOfTrackedItems = New List(Of HZP_TrackingID)
        Dim trackedItems = Await storeManager.TrackingidStore.GetTrackingID(TrackingID)
        listOfTrackedItems = trackedItems
        For Each trackedItem In listOfTrackedItems
            trackedItem.HZ_Dispositionid = DispositionID
            trackedItem.HZ_DRCode = DRCode
            trackedItem.HZ_ShipDispDate = DateTime.UtcNow
            Await storeManager.TrackingidStore.UpdateAsync(trackedItem)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Makes the same field changes as TrackedItem_SetDispositionID_ByTrackingID, but to the
    ''' tracked items that GetTrackingidsForStorageUnit returns for sStorage when its second
    ''' argument is True.
    ''' </summary>
    Public Async Function TrackedItem_SetDispositionID_ByStorageUnit(sSite As String, sStorage As String, sDispositionID As String, DRCode As String) As Task(Of Boolean)
        Dim str As String = $"SELECT * FROM HZP_TrackingID WHERE HZ_Unit = '{sStorage}' AND HZ_Unit IN ( SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{sSite}')"
        Dim storeManager = DependencyService.Get(Of IStoreManager)()
        Dim listOfTrackedItems = New List(Of HZP_TrackingID)
        Dim TrackedItems = Await storeManager.TrackingidStore.GetTrackingidsForStorageUnit(sStorage, True)
        listOfTrackedItems = TrackedItems
        For Each trackedItem In listOfTrackedItems
            trackedItem.HZ_Dispositionid = sDispositionID
            trackedItem.HZ_DRCode = DRCode
            trackedItem.HZ_ShipDispDate = DateTime.UtcNow
            Await storeManager.TrackingidStore.UpdateAsync(trackedItem)
        Next
        ' True comes back whatever was updated, so a caller cannot tell an empty unit from one
        ' whose items were all changed.
        Return True
    End Function

End Module
End Namespace
