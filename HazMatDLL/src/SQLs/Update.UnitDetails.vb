' Applies field updates to the local HazMat data for a single storage unit. Each public function
' resolves an IStoreManager through the Xamarin.Forms DependencyService, loads the matching rows,
' changes one field on each row, and saves the rows one at a time with UpdateAsync. Updates are
' awaited in order, so a failure partway through leaves the earlier rows already saved. Each
' function returns True when it finishes, even if no rows matched; the only False result comes
' from the raw query gate in the oldest-date function.
Imports HazMat.DataObjects
Imports HazMat.DataStore.Abstractions
Imports System.Linq
Imports HazMat.Utils
Imports Xamarin.Forms
Imports System.Threading.Tasks

Namespace SQLs
Partial Public Module Update
    Public Async Function StorageUnit_SetComplainceDays(ByVal Unit As String, ByVal ComplianceDays As String) As Task(Of Boolean)
        Dim StorageUnitsSnapshot = New List(Of HZP_Storage_Units)()
        Dim manager = DependencyService.Get(Of IStoreManager)()
        StorageUnitsSnapshot = Await manager.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)
        ' ComplianceDays is converted implicitly from String to Decimal. If that throws, for
        ' example for "abc", the exception is swallowed and the value stays Nothing, so every
        ' row's compliance days is cleared instead of the call failing. "30" stores 30.
        Dim complianceNumber As Nullable(Of Decimal) = Nothing
        Try
            complianceNumber = ComplianceDays
        Catch ex As Exception
        End Try
        For i As Integer = 0 To StorageUnitsSnapshot.Count - 1
            StorageUnitsSnapshot(i).HZ_ComplianceDays = complianceNumber
            Await manager.StorageUnitStore.UpdateAsync(StorageUnitsSnapshot(i))
        Next
        Return True
    End Function
    Public Async Function StorageUnit_SetDateTimeOldestToDateTimeActive(ByVal Unit As String) As Task(Of Boolean)

        Dim StorageUnitsDataSet = New List(Of HZP_Storage_Units)()
        ' The query works as a gate. If ExecuteQuery reports failure, the function returns False
        ' before any row is changed. Apostrophes in Unit are doubled, so O'Neil becomes O''Neil
        ' inside the literal, and units are compared case-insensitively.
        If Not IMECdb.ExecuteQuery(Of HZP_Storage_Units)("SELECT datetime(HZ_DateTimeActive, 'unixepoch') FROM HZP_Storage_Units WHERE 	(UPPER(HZ_Unit) = UPPER('" & Replace(Unit, "'", "''") & "') AND HZ_DateTimeOldest IS NULL) OR 	(UPPER(HZ_Unit) = UPPER('" & Replace(Unit, "'", "''") & "') AND HZ_DateTimeActive < HZ_DateTimeOldest)  ", StorageUnitsDataSet, "U") Then Return False

        Dim manager = DependencyService.Get(Of IStoreManager)()
        Dim StorageUnitsSnapshot = New List(Of HZP_Storage_Units)()
        StorageUnitsSnapshot = Await manager.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False) 'This may seem unececary but with the system original developmet of the HZP_FENDELIO.db3 the original dev used a view that combined the like data betwwen the online and offline db.  I have to make an effor to reference the CachedView avaiable via IMECdb's Elements 
        For i As Integer = 0 To StorageUnitsSnapshot.Count - 1
            ' This uses the same test as the query's WHERE clause. A missing oldest time, or an
            ' active time earlier than it, is replaced by the active time. An active time later
            ' than the oldest leaves the row untouched and unsaved.
            If StorageUnitsSnapshot(i).HZ_DateTimeOldest Is Nothing OrElse StorageUnitsSnapshot(i).HZ_DateTimeActive < StorageUnitsSnapshot(i).HZ_DateTimeOldest Then
                StorageUnitsSnapshot(i).HZ_DateTimeOldest = StorageUnitsSnapshot(i).HZ_DateTimeActive
                Await manager.StorageUnitStore.UpdateAsync(StorageUnitsSnapshot(i))
            End If
        Next
        Return True
    End Function
    Public Async Function StorageUnit_SetWasteCode(ByVal Unit As String, ByVal WasteCode As String) As Task(Of Boolean)
        Dim manager = DependencyService.Get(Of IStoreManager)() 'lets get a data manager
        Dim TrackingIDSnapshot As New List(Of HZP_TrackingID)()
        ' The True argument is passed through as is to the store's lookup of tracking IDs for this
        ' unit.
        TrackingIDSnapshot = Await manager.TrackingidStore.GetTrackingidsForStorageUnit(Unit, True)
        For i As Integer = 0 To TrackingIDSnapshot.Count - 1 'Just like this.
            TrackingIDSnapshot(i).HZ_Waste = WasteCode
            Await manager.TrackingidStore.UpdateAsync(TrackingIDSnapshot(i))
        Next
        ' This pass runs after every update, so a phantom row has the new waste code saved before
        ' it is removed. Any row whose HZ_OriginalPhantom is not Nothing is deleted.
        For i As Integer = 0 To TrackingIDSnapshot.Count - 1 'since i can't get HZ_Categorywasteinfo to accept the stream of sql from clicking other tables as of yet i have to remove rows manualy 
            If TrackingIDSnapshot(i).HZ_OriginalPhantom IsNot Nothing Then
                Await manager.TrackingidStore.RemoveAsync(TrackingIDSnapshot(i))
            End If
        Next
        Return True
    End Function
    Public Async Function StorageUnit_UpdateDateTimeLastSeen(ByVal Unit As String) As Task(Of Boolean)
        Dim StorageUnitsSnapshot = New List(Of HZP_Storage_Units)()
        Dim manager = DependencyService.Get(Of IStoreManager)()
        StorageUnitsSnapshot = Await manager.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)
        For i As Integer = 0 To StorageUnitsSnapshot.Count - 1
            ' DateTime.UtcNow is read again for each row, so stamps within one call can differ
            ' slightly.
            StorageUnitsSnapshot(i).HZ_DateTimeLastSeen = DateTime.UtcNow
            Await manager.StorageUnitStore.UpdateAsync(StorageUnitsSnapshot(i))
        Next
        Return True
    End Function
    Public Async Function StorageUnit_UpdateGPS(ByVal Unit As String, ByVal GPS As String) As Task(Of Boolean)
        Dim StorageUnitsSnapshot = New List(Of HZP_Storage_Units)()
        Dim manager = DependencyService.Get(Of IStoreManager)()
        StorageUnitsSnapshot = Await manager.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)
        For i As Integer = 0 To StorageUnitsSnapshot.Count - 1
            ' The GPS string is stored exactly as given, with no parsing or format check.
            StorageUnitsSnapshot(i).HZ_GPS = GPS
            Await manager.StorageUnitStore.UpdateAsync(StorageUnitsSnapshot(i))
        Next
        Return True
    End Function
End Module
End Namespace
