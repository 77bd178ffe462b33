' Records storage-unit and waste activity as rows in a system history table. Each public Record
' method maps its own arguments onto the same set of history columns and passes them, along with
' an activity code, to the private CreateEntry. CreateEntry runs a single SQL insert and turns its
' Boolean result into a cRetval. One overload of RecordStorageUnitMovedBetweenZones skips
' CreateEntry and calls its own insert routine. On its failure path, CreateEntry writes the shared
' mRetVal before logging.
Imports HazMat.DataObjects
Imports HazMat.DataObjects.Extensions
Imports HazMat.DataObjects.HazMat_Tables

Public Class cAuditing

    Public Class cSystemHistory
        ''' <summary>
        ''' Columns of a history row, in the same order as CreateEntry's parameters, plus
        ''' HZ_AuditID, which none of these methods supplies.
        ''' </summary>
        Public Enum eHZT_System_History
            HZ_ActivityCode
            HZ_TrackingID
            HZ_SourceObject
            HZ_TargetObject
            HZ_SourceQty
            HZ_TargetQty
            HZ_InUnit
            HZ_Site
            HZ_Comment
            HZ_AuditID
        End Enum


        ''' <summary>
        ''' Passes all nine values straight to the insert. On failure it stores the resource message
        ''' in the shared mRetVal, writes it to the log, and returns an Error carrying that message.
        ''' On success it returns Valid with no message.
        ''' </summary>
        Private Shared Async Function CreateEntry(ActivityCode As cEnums.eActivityCode, HZ_TrackingID As String, HZ_SourceObject As String, HZ_TargetObject As String, HZ_SourceQty As Decimal?, HZ_TargetQty As Decimal?, HZ_InUnit As String, HZ_Site As String, HZ_Comment As String) As Task(Of cRetval)
            Dim successful As Boolean = Await SQLs.Insert.SystemActivity_CreateEntryInSystemHistoryTable(ActivityCode, HZ_TrackingID, HZ_SourceObject, HZ_TargetObject, HZ_SourceQty, HZ_TargetQty, HZ_InUnit, HZ_Site, HZ_Comment)
            If Not successful Then
                mRetVal.r.Message = My.Resources.ResourcesNew.ERROR_Failed_to_Create_System_History_Record
                Dim WriteToLogType As Integer = 1

                WriteToLog(mRetVal.r.Message, WriteToLogType)

                Return New cRetval(eRetval.Error, mRetVal.r.Message)
            End If

            Return New cRetval(eRetval.Valid)
        End Function

        Public Shared Async Function RecordUnitDisposed(SourceObject As String, TargetObject As String, UnitID As String, Site As String, Optional Comment As String = "") As Task(Of cRetval)
            ' Uses IsNullOrEmpty, so a whitespace-only comment is kept here, whereas the shipment
            ' methods below replace it. UnitID "U1" gives "Container (U1) disposed."
            If String.IsNullOrEmpty(Comment) Then
                Comment = $"Container ({UnitID}) disposed."
            End If

            ' The tracking ID is an empty string rather than Nothing, both quantities are Nothing,
            ' and the unit goes in the HZ_InUnit column.
            Return Await CreateEntry(cEnums.eActivityCode.Waste_Disposed, "", SourceObject, TargetObject, Nothing, Nothing, UnitID, Site, Comment)
        End Function

        Public Shared Async Function RecordWasteGenerated(TrackingID As String, UnitID As String, Site As String, Qty As Decimal, UOM As String, Optional Comment As String = "") As Task(Of cRetval)
            ' The unit of measure goes in the source-object column and Qty in the source quantity,
            ' leaving both target fields empty.
            Return Await CreateEntry(cEnums.eActivityCode.Waste_Generated, TrackingID, UOM, Nothing, Qty, Nothing, UnitID, Site, Comment)
        End Function

        Public Shared Async Function RecordStorageUnitMovedBetweenZones(UnitID As String, Site As String, FromZone As String, ToZone As String, Optional Comment As String = "") As Task(Of cRetval)
            ' The zones go in the source and target object columns, and the tracking ID and
            ' quantities are left empty.
            Return Await CreateEntry(cEnums.eActivityCode.Storage_Unit_Moved_Between_Zones, Nothing, FromZone, ToZone, Nothing, Nothing, UnitID, Site, Comment)
        End Function

        ''' <summary>
        ''' Takes no site and calls a separate insert routine. On failure it returns an Error with
        ''' its own resource message, but it neither logs nor touches mRetVal.
        ''' </summary>
        Public Shared Async Function RecordStorageUnitMovedBetweenZones(Unit As String, ToZone As String, Optional CommentForSystemHistory As String = "") As Task(Of cRetval)
            Dim successful As Boolean = Await SQLs.Insert.SystemActivity_RecordMoveOfUnit(Unit, ToZone, CommentForSystemHistory)
            If Not successful Then
                Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_Failed_to_Create_System_History_Record_Unit_Moved)
            End If

            Return New cRetval(eRetval.Valid)
        End Function

        Public Shared Async Function RecordStorageUnitsCombined(FromUnit As String, ToUnit As String, Site As String, Optional Comment As String = "") As Task(Of cRetval)
            ' FromUnit is written both as the source object and as the in-unit, so the row is
            ' filed under the unit that was emptied into ToUnit.
            Return Await CreateEntry(cEnums.eActivityCode.Storage_Units_Combined, "", FromUnit, ToUnit, Nothing, Nothing, FromUnit, Site, Comment)
        End Function

        Public Shared Async Function RecordAttemptedUseOfDirtyUnit(UnitID As String, Site As String, Optional Comment As String = "") As Task(Of cRetval)
            Return Await CreateEntry(cEnums.eActivityCode.Attempted_Use_Of_Dirty_Storage_Unit, Nothing, Nothing, Nothing, Nothing, Nothing, UnitID, Site, Comment)
        End Function

        Public Shared Async Function RecordStorageUnitReclassified(UnitID As String, NewWasteCode As String, Site As String, Optional Comment As String = "") As Task(Of cRetval)
            Return Await CreateEntry(cEnums.eActivityCode.Waste_Reclassified_andor_Processed, Nothing, Nothing, NewWasteCode, Nothing, Nothing, UnitID, Site, Comment)
        End Function

        Public Shared Async Function RecordTracked_Item_Moved_Between_Storage_Units(TrackingID As String, FromUnit As String, ToUnit As String, Qty As Decimal, Site As String, Optional Comment As String = "") As Task(Of cRetval)
            ' The same Qty fills both the source and target quantity columns, because a move does
            ' not change the amount. The row is filed under FromUnit.
            Return Await CreateEntry(cEnums.eActivityCode.Tracked_Item_Moved_Between_Storage_Units, TrackingID, FromUnit, ToUnit, Qty, Qty, FromUnit, Site, Comment)
        End Function

        Public Shared Async Function RecordStorageUnitQuantified(UnitID As String, Site As String, Qty As Decimal, UOM As String, Optional Comment As String = "") As Task(Of cRetval)
            ' Only the target side is used: the unit of measure as target object and Qty as target
            ' quantity.
            Return Await CreateEntry(cEnums.eActivityCode.Storage_Unit_Quantified, Nothing, Nothing, UOM, Nothing, Qty, UnitID, Site, Comment)
        End Function

        Public Shared Async Function RecordQtyDecreased(UnitID As String, Site As String, BeforeQty As Decimal, AfterQty As Decimal, Optional Comment As String = "") As Task(Of cRetval)
            ' BeforeQty and AfterQty fill the source and target quantity columns. For example, 10
            ' and 7 record a drop of 3 in the unit.
            Return Await CreateEntry(cEnums.eActivityCode.QtyDecreased, Nothing, Nothing, Nothing, BeforeQty, AfterQty, UnitID, Site, Comment)
        End Function

        Public Shared Async Function RecordStorageUnitCreated(UnitID As String, Site As String, Optional Comment As String = "") As Task(Of cRetval)
            Return Await CreateEntry(cEnums.eActivityCode.Storage_Unit_Created, Nothing, Nothing, Nothing, Nothing, Nothing, UnitID, Site, Comment)
        End Function

        ''' <summary>
        ''' Site comes before UnitID here, the reverse of the sibling methods, so positional callers
        ''' must follow this order.
        ''' </summary>
        Public Shared Async Function RecordStorageUnitCleaned(Site As String, UnitID As String, Optional Comment As String = "") As Task(Of cRetval)
            Return Await CreateEntry(cEnums.eActivityCode.Storage_Unit_Cleaned, Nothing, Nothing, Nothing, Nothing, Nothing, UnitID, Site, Comment)
        End Function

        Public Shared Async Function RecordStorageUnitInspected(UnitID As String, Site As String, Optional Comment As String = "") As Task(Of cRetval)
            Return Await CreateEntry(cEnums.eActivityCode.Storage_Unit_Inspected, Nothing, Nothing, Nothing, Nothing, Nothing, UnitID, Site, Comment)
        End Function

        Public Shared Async Function RecordStorageUnitAddedToBulkShipment(UnitID As String, Site As String, BulkShipmentID As String, BulkShipmentUnit As String, Optional Comment As String = "") As Task(Of cRetval)
            ' BulkShipmentUnit appears only in this default text. If the caller passes a comment,
            ' the bulk container is stored nowhere in the row. For example, U1, B2 and S9 give
            ' "Container (U1) added to Bulk Container (B2) in Bulk Shipment (S9)."
            If String.IsNullOrWhiteSpace(Comment) Then
                Comment = $"Container ({UnitID}) added to Bulk Container ({BulkShipmentUnit}) in Bulk Shipment ({BulkShipmentID})."
            End If

            ' The shipment ID, not the bulk container, goes in the target-object column.
            Return Await CreateEntry(cEnums.eActivityCode.Storage_Unit_added_to_Bulk_Shipment, Nothing, UnitID, BulkShipmentID, Nothing, Nothing, UnitID, Site, Comment)
        End Function

        Public Shared Async Function RecordStorageUnitAddedToShipment(UnitID As String, Site As String, ShipmentID As String, Optional Comment As String = "") As Task(Of cRetval)
            If String.IsNullOrWhiteSpace(Comment) Then
                Comment = $"Container ({UnitID}) added to Shipment ({ShipmentID})."
            End If

            ' The unit is both source object and in-unit, and the shipment ID is the target
            ' object. This matches the removal record below, so add and remove rows for one
            ' shipment line up.
            Return Await CreateEntry(cEnums.eActivityCode.Container_Added_to_Shipment, Nothing, UnitID, ShipmentID, Nothing, Nothing, UnitID, Site, Comment)
        End Function

        Public Shared Async Function RecordStorageUnitRemovedFromShipment(UnitID As String, Site As String, ShipmentID As String, Optional Comment As String = "") As Task(Of cRetval)
            ' Replaces a null, empty or whitespace-only comment with generated text naming the
            ' unit and shipment.
            If String.IsNullOrWhiteSpace(Comment) Then
                Comment = $"Container ({UnitID}) removed from Shipment ({ShipmentID})."
            End If

            Return Await CreateEntry(cEnums.eActivityCode.Container_Removed_from_Shipment, Nothing, UnitID, ShipmentID, Nothing, Nothing, UnitID, Site, Comment)
        End Function
    End Class

    Public Class cUnitAuditing
    End Class

End Class
