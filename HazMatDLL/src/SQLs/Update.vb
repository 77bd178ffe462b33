' Builds SQL text for a tracked item's compliance timestamp, and updates storage units, tracking
' records and shipping records through the store manager that Xamarin.Forms DependencyService
' resolves. Each async function follows the same path: fetch the records matching a key, change
' fields on each one, then await UpdateAsync for one record at a time. Each returns True once its
' loop ends, even when no record matched and nothing was written. The SQL function only returns a
' string, and the caller must run it.
Option Strict On
Option Explicit On
Option Infer On

Imports HazMatDLL.cTimeZone

Imports MvvmHelpers

Imports HazMat.DataObjects

Namespace SQLs
    Partial Public Module Update


        ''' <summary>
        ''' Returns an UPDATE statement instead of executing it, so the caller decides when and
        ''' where it runs.
        ''' </summary>
        Public Function TrackedItem_SetDateTimeCompliance(ByVal TrackingID As String, ByVal ComplianceDate As Date?) As String

            Dim SQL As String

            ' A supplied date is passed through ConvertToUTC. A missing date falls back to the
            ' current UTC time, so ComplianceDate.Value below always has a value.
            If ComplianceDate.HasValue Then
                ComplianceDate = ConvertToUTC(ComplianceDate.Value)
            Else
                ComplianceDate = Date.UtcNow
            End If

            SQL = ""

            ' Single quotes in TrackingID are doubled to keep the value inside its literal, so
            ' O'Neil becomes 'O''Neil'. A Nothing ID becomes an empty string and only matches rows
            ' whose ID is empty.
            SQL = "UPDATE HZP_TrackingID " &
            " SET HZ_DateTimeCompliance = '" & ComplianceDate.Value.ToString("yyyy-MM-dd HH:mm:ss") & "'" &
            " WHERE HZ_TrackingID = '" & If(TrackingID, "").Replace("'", "''") & "'"

            Return SQL
        End Function


#Region "Storage Unit Updates"

        ''' <summary>
        ''' Empty site, zone or location arguments are stored as Nothing, so moving with an empty
        ''' zone clears the old zone instead of keeping it. GPS is overwritten only when it is not
        ''' blank, so an omitted GPS keeps the previous value.
        ''' </summary>
        Public Async Function StorageUnit_Move(ByVal sStorageUnit As String,
                                                 ByVal sMoveToSite As String,
                                                 ByVal sMoveToZone As String,
                                                 ByVal sMoveToLocation As String,
                                                 Optional ByVal GPS As String = "") As Task(Of Boolean)

            ' * Moves one storage unit.  
            Dim lstUnits As New List(Of HZP_Storage_Units)

            ' The store manager is resolved on every call rather than cached, so it must be
            ' registered with DependencyService before any function here runs.
            Dim _storeManager As HazMat.DataStore.Abstractions.IStoreManager = Xamarin.Forms.DependencyService.Get(Of HazMat.DataStore.Abstractions.IStoreManager)()

            ' get the storageunit to update
            lstUnits = CType(Await _storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, sStorageUnit, False), List(Of HZP_Storage_Units))

            For iCntr As Integer = 0 To lstUnits.Count - 1
                lstUnits(iCntr).HZ_Site = If(String.IsNullOrEmpty(sMoveToSite), Nothing, sMoveToSite)
                lstUnits(iCntr).HZ_Zone = If(String.IsNullOrEmpty(sMoveToZone), Nothing, sMoveToZone)
                lstUnits(iCntr).HZ_Location = If(String.IsNullOrEmpty(sMoveToLocation), Nothing, sMoveToLocation)
                ' The last-seen time is stamped in UTC on every move, whether or not the location
                ' actually changed.
                lstUnits(iCntr).HZ_DateTimeLastSeen = Date.UtcNow

                If Not String.IsNullOrWhiteSpace(GPS) Then
                    lstUnits(iCntr).HZ_GPS = GPS
                End If

                ' Updates are awaited one at a time. If one throws, the loop stops and the units
                ' already saved stay moved.
                Await _storeManager.StorageUnitStore.UpdateAsync(lstUnits(iCntr))
            Next

            Return True
        End Function

        ''' <summary>
        ''' Marks every unit returned for sStorageUnit as not clean by writing "N" to HZ_Clean.
        ''' </summary>
        Public Async Function StorageUnit_Dirty(ByVal sSite As String,
                                                ByVal sStorageUnit As String) As Task(Of Boolean)

            ' Sets the clean status to dirty
            Dim lstUnits As New List(Of HZP_Storage_Units)


            Dim _storeManager As HazMat.DataStore.Abstractions.IStoreManager = Xamarin.Forms.DependencyService.Get(Of HazMat.DataStore.Abstractions.IStoreManager)()

            ' get the storageunit to update
            lstUnits = CType(Await _storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, sStorageUnit, False), List(Of HZP_Storage_Units))

            For iCntr As Integer = 0 To lstUnits.Count - 1
                lstUnits(iCntr).HZ_Clean = "N"

                Await _storeManager.StorageUnitStore.UpdateAsync(lstUnits(iCntr))
            Next

            Return True
        End Function

#End Region


#Region "Shipping Updates"

        ''' <summary>
        ''' Stamps sShippingID onto every tracking record fetched for the storage unit. Unlike
        ''' Shipping_AddStorageUnitToShipment, an empty ID is written as it is rather than turned
        ''' into Nothing.
        ''' </summary>
        Public Async Function Shipping_AddAllTrackedItemsInStorageUnitToShipment(ByVal sStorageUnit As String,
                                                                                 ByVal sShippingID As String) As Task(Of Boolean)

            ' * Adds all tacked items in that storage unit to a shipping ID
            Dim lstTrackID As New List(Of HZP_TrackingID)

            Dim _storeManager As HazMat.DataStore.Abstractions.IStoreManager = Xamarin.Forms.DependencyService.Get(Of HazMat.DataStore.Abstractions.IStoreManager)()

            lstTrackID = CType(Await _storeManager.TrackingidStore.GetTrackingidsForStorageUnit(sStorageUnit, False), List(Of HZP_TrackingID))

            For iCntr As Integer = 0 To lstTrackID.Count - 1
                lstTrackID(iCntr).HZ_Shippingid = sShippingID

                Await _storeManager.TrackingidStore.UpdateAsync(lstTrackID(iCntr))
            Next

            Return True

        End Function

        ''' <summary>
        ''' Makes the expected assumption that the sStorageUnit exists in the app, or it wouldn't be getting moved.
        ''' </summary>
        Public Async Function Shipping_AddStorageUnitToShipment(ByVal sStorageUnit As String,
                                                                ByVal sShippingID As String) As Task(Of Boolean)

            Dim lstUnits As New List(Of HZP_Storage_Units)

            Dim _storeManager As HazMat.DataStore.Abstractions.IStoreManager = Xamarin.Forms.DependencyService.Get(Of HazMat.DataStore.Abstractions.IStoreManager)()

            ' get the storageunit to update
            lstUnits = CType(Await _storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, sStorageUnit, False), List(Of HZP_Storage_Units))

            For iCntr As Integer = 0 To lstUnits.Count - 1
                ' An empty or Nothing shipping ID is stored as Nothing, so passing "" detaches the
                ' unit from its shipment.
                lstUnits(iCntr).HZ_Shippingid = If(String.IsNullOrEmpty(sShippingID), Nothing, sShippingID)

                Await _storeManager.StorageUnitStore.UpdateAsync(lstUnits(iCntr))
            Next

            Return True

        End Function

        ''' <summary>
        ''' Writes "Y" to HZ_DocumentationInvalid on each shipping record returned for the ID,
        ''' saving the records sequentially.
        ''' </summary>
        Public Async Function Shipping_SetShippingDocumentationToBeInvalid(ByVal sShippingID As String) As Task(Of Boolean)

            Dim lstShip As New List(Of HZP_ShippingIDs)

            Dim _storeManager As HazMat.DataStore.Abstractions.IStoreManager = Xamarin.Forms.DependencyService.Get(Of HazMat.DataStore.Abstractions.IStoreManager)()

            lstShip = CType(Await _storeManager.ShippingIDsStore.GetShipingIDByString(sShippingID), List(Of HZP_ShippingIDs))

            For iCntr As Integer = 0 To lstShip.Count - 1
                lstShip(iCntr).HZ_DocumentationInvalid = "Y"

                Await _storeManager.ShippingIDsStore.UpdateAsync(lstShip(iCntr))
            Next

            Return True

        End Function

#End Region


    End Module
End Namespace
