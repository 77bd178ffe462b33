' Updates stored tracking-ID records and their extension records through the IStoreManager that
' DependencyService resolves on each call. Each function fetches the matching records from a store
' and changes fields on each one in memory. It then awaits UpdateAsync for that record before
' moving to the next, so writes run one at a time in list order. Each function returns True once
' its loop ends, including when no record matched.
Imports HazMatDLL.HazMatDataAccess
Imports HazMat.DataObjects
Imports System.Threading.Tasks
Imports System.Linq
Imports HazMat.Common
Imports Xamarin.Forms
Imports HazMat.DataStore.Abstractions

Namespace SQLs
Partial Public Module Update

    ''' <summary>
    ''' Sets unit, quantity and original UOM on every record for the tracking ID. An empty or null
    ''' Unit or UOM is stored as Nothing rather than an empty string, while Qty, including zero, is
    ''' written as given.
    ''' </summary>
    Public Async Function TrackedItem_Update(WhereTrackingID As String, Unit As String, Qty As Decimal, UOM As String) As Task(Of Boolean)

        Dim list As New List(Of HZP_TrackingID)
        Dim data As IStoreManager = DependencyService.Get(Of IStoreManager)()
        list = Await data.TrackingidStore.GetTrackingID(WhereTrackingID)
        For i As Integer = 0 To list.Count - 1
            list.Item(i).HZ_Unit = If(String.IsNullOrEmpty(Unit), Nothing, Unit)
            list.Item(i).HZ_Qty = Qty
            list.Item(i).HZ_OriginalUOM = If(String.IsNullOrEmpty(UOM), Nothing, UOM)
            Await data.TrackingidStore.UpdateAsync(list.Item(i))
        Next
        Return True
    End Function

    ''' <summary>
    ''' Changes only the quantity, leaving unit and UOM as they were on each matched record.
    ''' </summary>
    Public Async Function TrackedItem_Update(WhereTrackingID As String, Qty As Decimal) As Task(Of Boolean)

        Dim list As New List(Of HZP_TrackingID)
        Dim data As IStoreManager = DependencyService.Get(Of IStoreManager)()
        list = Await data.TrackingidStore.GetTrackingID(WhereTrackingID)
        For i As Integer = 0 To list.Count - 1
            list.Item(i).HZ_Qty = Qty
            Await data.TrackingidStore.UpdateAsync(list.Item(i))
        Next
        Return True
    End Function

    ''' <summary>
    ''' Overwrites all nine extension fields on every matching extension record with the values
    ''' passed; an empty string is saved as is.
    ''' </summary>
    Public Async Function TrackingID_Extension_Update(TrackingID As String, Type As String, Manufacturer As String, ManufactureDate As Date, Serial As String, Model As String, License As String, HZ_ManufacturerQty As Decimal,
                                     HZ_Description As String, HZ_Nuclide As String) As Task(Of Boolean)

        Dim list As New List(Of HZP_TrackingID_Extension)
        Dim data As IStoreManager = DependencyService.Get(Of IStoreManager)()
        list = Await data.TrackingID_ExtensionStore.GetTrackingID(TrackingID)
        For i As Integer = 0 To list.Count - 1
            list.Item(i).HZ_Type = Type
            list.Item(i).HZ_Manufacturer = Manufacturer
            list.Item(i).HZ_DateManufactured = ManufactureDate
            list.Item(i).HZ_SerialNo = Serial
            list.Item(i).HZ_ModelNo = Model
            list.Item(i).HZ_LicenceNo = License
            list.Item(i).HZ_ManufacturerQty = HZ_ManufacturerQty
            list.Item(i).HZ_Description = HZ_Description
            list.Item(i).HZ_Nuclide = HZ_Nuclide
            Await data.TrackingID_ExtensionStore.UpdateAsync(list.Item(i))
        Next
        Return True

    End Function

    ''' <summary>
    ''' Rewrites HZ_Unit to ToUnit on every tracking record returned for FromUnit. If an update
    ''' throws partway, records saved before it stay moved.
    ''' </summary>
    Public Async Function TrackedItem_TransferTrackedItemsFromSourceUnitToTargetUnit(FromUnit As String, ToUnit As String) As Task(Of Boolean)

        Dim list As New List(Of HZP_TrackingID)
        Dim data As IStoreManager = DependencyService.Get(Of IStoreManager)()
        list = Await data.TrackingidStore.GetTrackingidsForStorageUnit(FromUnit, False)
        For i As Integer = 0 To list.Count - 1
            list.Item(i).HZ_Unit = ToUnit
            Await data.TrackingidStore.UpdateAsync(list.Item(i))
        Next
        Return True
    End Function

End Module
End Namespace
