' Writes disposition, timestamp and text-field changes to storage unit and tracked item records
' through the IStoreManager that Xamarin.Forms DependencyService resolves. Each function resolves
' its own store, so calls share no state. Each one fetches rows with a store query, keeps only the
' requested site in memory where a site is given, changes fields on each row, and saves the rows
' one at a time with awaited UpdateAsync calls. The functions return True once the loop ends, so
' True does not mean any row was found.
Option Strict On
Imports HazMat.DataStore.Abstractions
Imports HazMat.DataObjects
Imports Xamarin.Forms
Imports System.Threading.Tasks
Imports System.Linq
Imports System.Collections.Generic

Namespace SQLs
Partial Public Module Update

    ''' <summary>
    ''' Stamps every storage unit row returned for Unit with the current local time as its creation
    ''' time and saves each row separately. It returns True even when no row matches.
    ''' </summary>
    Async Function StorageUnit_UpdateDateCreated(ByVal Unit As String) As Task(Of Boolean)

        Dim SelectSQL As New List(Of HZP_Storage_Units)
        Dim dataStore As IStoreManager = DependencyService.Get(Of IStoreManager)()
        ' CType here is a cast, so the store must return a List(Of HZP_Storage_Units) at run time,
        ' or an InvalidCastException is thrown.
        SelectSQL = CType((Await dataStore.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)), List(Of HZP_Storage_Units))
        Dim i As Integer = 0

        While i < SelectSQL.Count


            SelectSQL(i).HZ_DateTimeCreated = DateTime.Now
            Await dataStore.StorageUnitStore.UpdateAsync(SelectSQL(i))
            i += 1
        End While

        Return True
    End Function

    ''' <summary>
    ''' Sets a string value into a patricular Unit and Field.  
    ''' Currently only supports HZ_TopHazard and HZ_LastWaste fields
    ''' </summary>
    ''' <param name="Unit">
    ''' The HZ_Unit to be modified.
    ''' </param>
    ''' <param name="Field">
    ''' The HZ_Field to be modified.  Currently only supports HZ_TopHazard and HZ_LastWaste fields
    ''' </param>
    ''' <param name="Value">
    ''' The new value to set into the HZ_Field.
    ''' </param>
    ''' <returns>
    ''' True if the row/field was successfully updated.
    ''' </returns>
    Async Function StorageUnit_SetStringField(ByVal Unit As String, ByVal Field As String, ByVal Value As String) As Task(Of Boolean)

        Dim SelectSQL As New List(Of HZP_Storage_Units)
        Dim dataStore As IStoreManager = DependencyService.Get(Of IStoreManager)()
        SelectSQL = CType((Await dataStore.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)), List(Of HZP_Storage_Units))
        Dim i As Integer = 0

        ' The Field check runs inside the loop. With no matching rows the function returns True
        ' for any Field. With an unsupported Field it returns False at the first row, before any
        ' row is saved.
        While i < SelectSQL.Count

            If Field = "HZ_TopHazard" Then
                SelectSQL(i).HZ_TopHazard = Value
            ElseIf Field = "HZ_LastWaste" Then
                SelectSQL(i).HZ_LastWaste = Value
            Else
                'Return error.  This function only supports Unit "HZ_TopHazard" and "HZ_LastWaste"
                Return False
            End If
            Await dataStore.StorageUnitStore.UpdateAsync(SelectSQL(i))
            i += 1
        End While


        Return True
    End Function

    ''' <summary>
    ''' Marks the units in sZone that belong to sSite as disposed under sDispositionID and DRCode,
    ''' stamping the disposal time in UTC.
    ''' </summary>
    Async Function StorageUnit_SetDispositionID_ByZone(ByVal sSite As String, ByVal sZone As String,
                                                       ByVal sDispositionID As String, ByVal DRCode As String,
                                                       Optional ByVal DisposalZoneToMoveUnitTo As String = "") As Task(Of Boolean)
        Dim SQL As String
        SQL = String.Format("SELECT * FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND HZ_Zone = '{1}' ",
                            sSite, sZone)
        Dim dataStore As IStoreManager = DependencyService.Get(Of IStoreManager)()
        Dim SelectSQL = New List(Of HZP_Storage_Units)
        ' The store query is by zone only and the site filter runs in memory, so a zone name
        ' shared by two sites changes only sSite's units.
        SelectSQL = CType((Await dataStore.StorageUnitStore.GetStorageUnitsByZone(False, sZone)), List(Of HZP_Storage_Units)).Where(Function(u) u.HZ_Site = sSite).ToList()

        For Each SelectRow In SelectSQL
            SelectRow.HZ_Dispositionid = sDispositionID
            SelectRow.HZ_DRCode = DRCode
            SelectRow.HZ_DateTimeDisposed = DateTime.UtcNow
            ' Without a disposal zone the units keep sZone, the zone they were fetched by.
            SelectRow.HZ_Zone = If(DisposalZoneToMoveUnitTo = "", sZone, DisposalZoneToMoveUnitTo)      ' change their zone back to the disposal zone.
            Await dataStore.StorageUnitStore.UpdateAsync(SelectRow)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Applies the disposition to the tracked items of sSite's units in sZone, and leaves the unit
    ''' rows unchanged. Units are found by their current HZ_Zone, so units already moved to a
    ''' disposal zone by StorageUnit_SetDispositionID_ByZone are no longer found under sZone.
    ''' </summary>
    Async Function TrackedItem_SetDispositionID_ByZone(ByVal sSite As String, ByVal sZone As String,
                                                       ByVal sDispositionID As String, ByVal DRCode As String) As Task(Of Boolean)
        Dim SQL As String
        Dim dataStore As IStoreManager = DependencyService.Get(Of IStoreManager)()
        Dim SelectSQL As New List(Of HZP_Storage_Units)
        Dim TrackedItemList As New List(Of HZP_TrackingID)

        SQL = String.Format("SELECT * FROM  HZP_TrackingID WHERE HZ_Unit IN ( SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND HZ_Zone = '{1}' )",
                sSite, sZone)
        SelectSQL = CType((Await dataStore.StorageUnitStore.GetStorageUnitsByZone(False, sZone)), List(Of HZP_Storage_Units)).Where(Function(u) u.HZ_Site = sSite).ToList()

        ' Items are fetched for the site-filtered unit list, so items under another site's units
        ' in a zone with the same name are not touched.
        TrackedItemList = CType(Await dataStore.TrackingidStore.GetTrackingidsForStorageUnits(SelectSQL, True), List(Of HZP_TrackingID))

        For Each TrackedItemRow In TrackedItemList
            TrackedItemRow.HZ_Dispositionid = sDispositionID
            TrackedItemRow.HZ_DRCode = DRCode
            TrackedItemRow.HZ_ShipDispDate = DateTime.UtcNow
            Await dataStore.TrackingidStore.UpdateAsync(TrackedItemRow)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Disposes the units of sSite that the store returns for BatchNo. As in the zone version, the
    ''' batch query has no site and the site filter runs in memory.
    ''' </summary>
    Async Function StorageUnit_SetDispositionID_ByBatchNo(ByVal sSite As String, ByVal BatchNo As String,
                                                          ByVal DispositionID As String, ByVal DRCode As String,
                                                          Optional ByVal DisposalZoneToMoveUnitTo As String = "") As Task(Of Boolean)
        Dim SQL As String
        SQL = String.Format("SELECT * FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND ( HZ_LotNumber = '{1}' OR HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_LotNumber = '{1}' ) )",
                sSite, BatchNo)
        Dim dataStore As IStoreManager = DependencyService.Get(Of IStoreManager)()
        Dim SelectSQL = New List(Of HZP_Storage_Units)
        SelectSQL = CType((Await dataStore.StorageUnitStore.GetStorageUnitsByBatch(False, BatchNo)), List(Of HZP_Storage_Units)).Where(Function(u) u.HZ_Site = sSite).ToList()

        For Each SelectRow In SelectSQL
            SelectRow.HZ_Dispositionid = DispositionID
            SelectRow.HZ_DRCode = DRCode
            SelectRow.HZ_DateTimeDisposed = DateTime.UtcNow
            SelectRow.HZ_Zone = DisposalZoneToMoveUnitTo      ' change their zone back to the disposal zone.
            Await dataStore.StorageUnitStore.UpdateAsync(SelectRow)
        Next

        Return True
    End Function

End Module
End Namespace
