' Detaches records from shipments and moves tracked items between storage units. Each function
' gets the store manager from the Xamarin.Forms DependencyService, loads the matching records,
' changes fields in memory, then saves each record with its own awaited UpdateAsync. There is no
' transaction, so a failure partway leaves the earlier records saved. Empty strings are stored as
' Nothing, and each function returns True once its loop finishes.
Imports System.Threading.Tasks
Imports HazMat.DataObjects
Imports HazMat.DataStore.Abstractions
Imports Xamarin.Forms


Namespace SQLs
Partial Public Module Update
#Region "Update 2017-01-31"


    ''' <summary>
    ''' Clears the shipment link on each tracked item in the unit; Shipping_RemoveUnitFromShipment
    ''' clears the link on the unit record itself.
    ''' </summary>
    Public Async Function Shipping_RemoveAllTrackedItemsInStorageUnitFromShipment(sStorageUnit As String) As Task(Of Boolean)
        Dim tList As New List(Of HZP_TrackingID)
        Dim store = DependencyService.Get(Of IStoreManager)()
        Dim temp = Await store.TrackingidStore.GetTrackingidsForStorageUnit(sStorageUnit, True)
        tList = temp
        For x = 0 To tList.Count - 1
            tList(x).HZ_Shippingid = Nothing
            Await store.TrackingidStore.UpdateAsync(tList(x))
        Next
        Return True
    End Function
    ''' <summary>
    ''' Clears the shipment link on the matching storage unit records and leaves their tracked items
    ''' unchanged.
    ''' </summary>
    Public Async Function Shipping_RemoveUnitFromShipment(sStorageUnit As String) As Task(Of Boolean)
        Dim tList As New List(Of HZP_Storage_Units)
        Dim store = DependencyService.Get(Of IStoreManager)()
        Dim temp = Await store.StorageUnitStore.GetStorageUnitsByUnit(False, sStorageUnit, False)
        tList = temp
        For x = 0 To tList.Count - 1
            tList(x).HZ_Shippingid = Nothing
            Await store.StorageUnitStore.UpdateAsync(tList(x))
        Next
        Return True
    End Function

    ''' <summary>
    ''' With source U1 and target U2, each item ends with HZ_Unit U2 and HZ_LastUnit U1; an empty
    ''' target leaves the items with no unit.
    ''' </summary>
    Public Async Function StorageUnit_CombineTrackedItemIntoTargetUnit(SourceUnitID As String, TargetUnitID As String) As Task(Of Boolean)

        Dim tList As New List(Of HZP_TrackingID)
        Dim store = DependencyService.Get(Of IStoreManager)()
        Dim temp = Await store.TrackingidStore.GetTrackingidsForStorageUnit(SourceUnitID, True)
        tList = temp
        For Each item In tList
            item.HZ_Unit = If(String.IsNullOrEmpty(TargetUnitID), Nothing, TargetUnitID)
            item.HZ_LastUnit = If(String.IsNullOrEmpty(SourceUnitID), Nothing, SourceUnitID)

            Await store.TrackingidStore.UpdateAsync(item)
        Next

        Return True
    End Function
    ''' <summary>
    ''' The caller supplies the previous unit; it is not read from the record.
    ''' </summary>
    Public Async Function TrackedItem_CombineTrackedItemWithStorageUnit(TrackingID As String, NewStorageUnit As String, PreviousStorageUnit As String) As Task(Of Boolean)
        Dim tList As New List(Of HZP_TrackingID)
        Dim store = DependencyService.Get(Of IStoreManager)()
        Dim temp = Await store.TrackingidStore.GetTrackingID(TrackingID)
        tList = temp
        For x = 0 To tList.Count - 1
            tList(x).HZ_Unit = If(String.IsNullOrEmpty(NewStorageUnit), Nothing, NewStorageUnit)
            tList(x).HZ_LastUnit = If(String.IsNullOrEmpty(PreviousStorageUnit), Nothing, PreviousStorageUnit)

            Await store.TrackingidStore.UpdateAsync(tList(x))
        Next
        Return True
    End Function
    Public Async Function TrackedItem_Update_Qty_And_OriginalQtyAndUOM(TrackingID As String, Quantity As String, OriginalQty As String, OriginalUOM As String,
     Optional Target As eTrackingID = eTrackingID.HZP_TrackingID) As Task(Of Boolean)
        Dim tList As New List(Of HZP_TrackingID)
        Dim store = DependencyService.Get(Of IStoreManager)()
        Dim temp = Await store.TrackingidStore.GetTrackingID(TrackingID)
        tList = temp
        For x = 0 To tList.Count - 1
            ' CDec reads the text in the current culture and throws on non-numeric text, which
            ' ends the loop after earlier records were saved; empty text stores 0.
            tList(x).HZ_Qty = If(String.IsNullOrEmpty(Quantity), 0D, CDec(Quantity))
            tList(x).HZ_OriginalQty = If(String.IsNullOrEmpty(OriginalQty), 0D, CDec(OriginalQty))
            tList(x).HZ_OriginalUOM = If(String.IsNullOrEmpty(OriginalUOM), Nothing, OriginalUOM)
            ' Only items attached to a shipment have their shipped quantity set to the new
            ' quantity.
            If tList(x).HZ_Shippingid IsNot Nothing Then
                tList(x).HZ_ShippedQty = If(String.IsNullOrEmpty(Quantity), 0D, CDec(Quantity))
            End If
            Await store.TrackingidStore.UpdateAsync(tList(x))
        Next
        Return True
    End Function

#End Region '2017-01-31
End Module
End Namespace
