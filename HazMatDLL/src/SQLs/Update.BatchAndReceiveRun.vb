' Updates stored batch and receive-run records through the IStoreManager resolved from the
' Xamarin.Forms DependencyService. One routine loads the storage units of a batch, then the
' tracking IDs of those units, and stamps each tracking ID with a disposition, DR code and the
' current UTC date before saving it. The other loads the received-unit master rows of a receive
' run and adds to their accepted or rejected totals, depending on the reject status.
Imports System.Reflection
Imports System.Threading.Tasks
Imports HazMat.DataObjects
Imports HazMat.DataObjects.PhysicalUnitLifecycleMilestoneNames
Imports HazMat.DataStore.Abstractions
Imports HazMatDLL.SQLs.Delete
Imports HazMatDLL.SQLs.Insert
Imports HazMatDLL.SQLs.Read2
Imports Xamarin.Forms
Imports System.Collections.Generic

Namespace SQLs
    Partial Public Module Update

        Public Async Function TrackedItem_SetDispositionID_ByBatchNo(sSite As String, BatchNo As String, DispositionID As String, DRCode As String) As Task(Of Boolean)
            Dim sql As String = $"SELECT * FROM  HZP_TrackingID WHERE HZ_LotNumber = '{BatchNo}' " &
                                    $"AND HZ_Unit IN " &
                                    $"( SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{sSite}' ) " &
                                "OR HZ_Unit IN " &
                                    $"( SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_LotNumber = '{BatchNo}' AND HZ_Site = '{sSite}' )"

            Dim _storemanager As IStoreManager = DependencyService.Get(Of IStoreManager)()

            Dim units As New List(Of HZP_Storage_Units)
            ' Units are fetched first because tracking IDs are looked up from a list of units, not
            ' from the batch number.
            units = Await _storemanager.StorageUnitStore.GetStorageUnitsByBatch(False, BatchNo)
            Dim TIDsToUpdate As New List(Of HZP_TrackingID)
            TIDsToUpdate = Await _storemanager.TrackingidStore.GetTrackingidsForStorageUnits(units, True)

            ' Each save is awaited before the next one starts, so a failing update throws and
            ' leaves the earlier items already saved.
            For Each item As HZP_TrackingID In TIDsToUpdate
                '  update trackingids

                item.HZ_Dispositionid = DispositionID
                item.HZ_DRCode = DRCode
                item.HZ_ShipDispDate = Date.UtcNow

                Await _storemanager.TrackingidStore.UpdateAsync(item)

            Next
            ' Returns True even when no tracking IDs were found.
            Return True

        End Function

        Public Async Function ReceivedUnitMaster_Increment(currentReceiveRun As String, eRejectStatus As RejectStatus, Optional iIncrementBy As Integer = 1) As Task(Of Boolean)

            Dim _storemanager As IStoreManager = DependencyService.Get(Of IStoreManager)()


            Dim rums As New List(Of HZP_Received_Unit_Master)
            rums = Await _storemanager.Received_Unit_MasterStore.GetByReceiveRun(currentReceiveRun)

            Select Case eRejectStatus
                Case RejectStatus.Accepted
                    For Each item As HZP_Received_Unit_Master In rums
                        ' CShort throws OverflowException for an increment above 32767, and the
                        ' Short total can overflow in the same way.
                        item.HZ_TotalUnitsReceived += CShort(iIncrementBy)
                        Await _storemanager.Received_Unit_MasterStore.UpdateAsync(item)
                    Next
                Case RejectStatus.Rejected
                    For Each item As HZP_Received_Unit_Master In rums
                        item.HZ_TotalUnitsRejected += CShort(iIncrementBy)
                        Await _storemanager.Received_Unit_MasterStore.UpdateAsync(item)
                    Next
                ' Any other status returns False without changing any rows, while an empty receive
                ' run returns True with nothing updated.
                Case Else
                    Return False
            End Select
            Return True

        End Function

    End Module
End Namespace
