' Updates one field on every storage-unit record that matches a unit, or stamps the tracking-ID
' records for that unit. Each function gets the store manager from the Xamarin.Forms
' DependencyService, loads the matching records, changes the field in memory, and then awaits
' UpdateAsync for one record at a time. If a write fails partway through, the records already
' written stay changed. Date arguments are converted to UTC before they are stored. Every function
' returns True once its loop ends.
Imports HazMat.DataObjects
Imports Ht = HazMat.Utils.cHazutils
Imports HazMat.DataStore.Abstractions
Imports Xamarin.Forms
Imports System.Threading.Tasks



Namespace SQLs
Partial Public Module Update

#Region "  Update Tables - StorageUnit"


#Region "StorageUnit_SetHZ_DateTimeMax"
    Async Function StorageUnit_SetHZ_DateTimeMax(Unit As String, _
                                            DateTimeMax As Date) _
                                      As Task(Of Boolean)

        ' The date is converted once, before the loop, so every matching record receives the same
        ' UTC value.
        DateTimeMax = cTimeZone.ConvertToUTC(DateTimeMax)

        Dim StorageUnitResults As New List(Of HZP_Storage_Units)
        Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
        ' The same query with the same arguments is used by each storage-unit setter here, so all
        ' of them act on the same set of records for Unit. An empty list means no writes are made,
        ' and the function still returns True.
        StorageUnitResults = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)
        For x = 0 To StorageUnitResults.Count - 1
            StorageUnitResults(x).HZ_DateTimeMax = DateTimeMax
            Dim Result = Await storeManager.StorageUnitStore.UpdateAsync(StorageUnitResults(x))
        Next
Done:
        Return True
    End Function
#End Region

#Region "StorageUnit_SetTopHazard"
    Async Function StorageUnit_SetTopHazard(Unit As String, _
                                            sTopHazard As String) _
                                      As Task(Of Boolean)

        Dim StorageUnitResults As New List(Of HZP_Storage_Units)
        Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
        StorageUnitResults = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)
        For x = 0 To StorageUnitResults.Count - 1
            ' The value is stored exactly as passed. No check or trimming is applied.
            StorageUnitResults(x).HZ_TopHazard = sTopHazard
            Dim Result = Await storeManager.StorageUnitStore.UpdateAsync(StorageUnitResults(x))
        Next
Done:
        Return True
    End Function
#End Region

#Region "StorageUnit_SetTopHazardNull"
    Async Function StorageUnit_SetTopHazardNull(Unit As String) _
                                        As Task(Of Boolean)

        Dim StorageUnitResults As New List(Of HZP_Storage_Units)
        Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
        StorageUnitResults = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)
        For x = 0 To StorageUnitResults.Count - 1
            ' Nothing clears the field rather than storing a value. This lets callers reset the
            ' top hazard without supplying a placeholder string.
            StorageUnitResults(x).HZ_TopHazard = Nothing
            Dim Result = Await storeManager.StorageUnitStore.UpdateAsync(StorageUnitResults(x))
        Next
Done:
        Return True
    End Function
#End Region

#Region "StorageUnit_SetLastWaste"
    Async Function StorageUnit_SetLastWaste(Unit As String, _
                                            sWasteCode As String) _
                                      As Task(Of Boolean)

        Dim StorageUnitResults As New List(Of HZP_Storage_Units)
        Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
        StorageUnitResults = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)
        For x = 0 To StorageUnitResults.Count - 1
            ' The previous waste code is overwritten on each call, so the field holds the most
            ' recent code written for the unit.
            StorageUnitResults(x).HZ_LastWaste = sWasteCode
            Dim Result = Await storeManager.StorageUnitStore.UpdateAsync(StorageUnitResults(x))
        Next
Done:
        Return True
    End Function
#End Region

#Region "StorageUnit_SetDateTimeOldestIfOlder"
    Async Function StorageUnit_SetDateTimeOldestIfOlder(Unit As String, _
                                               DateTime As Date) _
                                         As Task(Of Boolean)

        DateTime = cTimeZone.ConvertToUTC(DateTime)
        Dim StorageUnitResults As List(Of HZP_Storage_Units)
        Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
        StorageUnitResults = Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)
        For x = 0 To StorageUnitResults.Count - 1
            ' Nothing and Date.MinValue are both treated as unset, so the first real date written
            ' always takes effect.
            Dim Stored As Date? = StorageUnitResults(x).HZ_DateTimeOldest
            ' The value only ever moves earlier. For example, if the stored value is 10:00 UTC and
            ' DateTime converts to 09:00, then 09:00 is written. A converted 11:00 leaves the
            ' record unchanged and makes no update call.
            If Stored Is Nothing OrElse Stored.Value = Date.MinValue OrElse DateTime < Stored.Value Then
                StorageUnitResults(x).HZ_DateTimeOldest = DateTime
                Dim Result = Await storeManager.StorageUnitStore.UpdateAsync(StorageUnitResults(x))
            End If
        Next
Done:
        Return True
    End Function
#End Region


#Region "StorageUnit_SetOriginalDate"
    Async Function StorageUnit_SetOriginalDate(Unit As String) As Task(Of Boolean)


        Dim NewLocationList As New List(Of HZP_TrackingID)
        Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
        ' The current UTC time is written to every returned tracking ID without any comparison.
        ' Unlike the "oldest" setter above, this replaces any earlier original date.
        NewLocationList = Await storeManager.TrackingidStore.GetTrackingidsForStorageUnit(Unit, True)
        For x = 0 To NewLocationList.Count - 1
            ' Date.UtcNow is read again for each item, so items stamped in one call can differ
            ' slightly.
            NewLocationList(x).HZ_OriginalDate = Date.UtcNow
            Dim Result = Await storeManager.TrackingidStore.UpdateAsync(NewLocationList(x))
        Next
        Return True
    End Function
#End Region


#End Region

End Module
End Namespace
