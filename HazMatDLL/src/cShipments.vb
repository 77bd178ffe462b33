' Reads and validates shipment records and adds storage units to unshipped shipments. Field reads
' and existence checks go through GetRow or GetField, which query the shipment table one shipment
' at a time. AddStorageUnitToShipment chains these checks with the unit, hazard and other-shipment
' checks, then either assigns the unit to the shipment or moves its contents into the shipment's
' bulk unit. Every method reports its outcome through a cRetval and returns at the first failure,
' so updates already made stay in place. Option Compare Text makes the string = and <> tests below
' case-insensitive.
Option Compare Text
Option Explicit OFF
Option Strict ON
Imports HazMat.DataObjects

Public Class cShipments

    ''' <summary>
    ''' Any makes Exists skip both shipped and unshipped tests; Shipped and UnShipped are decided
    ''' only by whether HZ_DateTimeShipped has a value.
    ''' </summary>
    Enum eShipState
        Any
        Shipped
        UnShipped
    End Enum

    ''' <summary>
    ''' Member names are passed through ToString into the field-selection queries, so each name must
    ''' match a column exactly; renaming a member changes the column being queried.
    ''' </summary>
    Enum eHZP_ShippingIDs
        HZ_ShippingID
        HZ_ShipmentType
        HZ_ShippingDescription
        HZ_DateTimeCreated
        HZ_DateTimePrinted
        HZ_DateTimeShipped
        HZ_DateTimeDisposed
        HZ_DateTimeDisposalCert
        HZ_DateTimeCosted
        HZ_DateTimeReceived
        HZ_UserCreated
        HZ_UserPrinted
        HZ_UserShipped
        HZ_UserDisposed
        HZ_UserCosted
        HZ_UserReceived
        HZ_FullUserCreated
        HZ_FullUserPrinted
        HZ_FullUserShipped
        HZ_FullUserDisposed
        HZ_FullUserCosted
        HZ_FullUserReceived
        HZ_DisposalCertNo
        HZ_ExpectedCost
        HZ_InvoicedCost
        HZ_DocumentationInvalid
        HZ_LoadPlanWidth
        HZ_LoadPlanLength
        HZ_Notifier
        HZ_Disposer
        HZ_Carrier1
        HZ_Carrier2
        HZ_Carrier3
        HZ_CarrierReg1
        HZ_CarrierReg2
        HZ_CarrierReg3
        HZ_CountryCode
        HZ_Annex
        HZ_Technology
        HZ_SealNumber
        HZ_DocList
        HZ_Seq
        HZ_ShippingTemplate
        HZ_Hazardous
        HZ_WasteType
        HZ_SiteShipped
        HZ_SiteReceived
        HZ_CertWarningDays
        HZ_ForceDRCode
        HZ_ManifestNo
        HZ_ShippingLabelFormat
        HZ_ProducingSite
        HZ_CarrierNotified
        HZ_DisposerNotified
        HZ_BulkUnit
    End Enum

    Public Class HZP_ShipmentsFieldList : Inherits cFieldList(Of eHZP_ShippingIDs)
        Sub New()
            MyBase.New("HZP_ShippingIDs")
        End Sub
    End Class

    ''' <summary>
    ''' The requested field is read first, then HZ_ShippingID is read separately so a null field
    ''' value can be told apart from a shipment that does not exist. Query failures give Error, a
    ''' missing shipment gives Invalid, and Value may already be set when Invalid is returned.
    ''' </summary>
    Private Shared Function GetField(ShippingID As String, Field As eHZP_ShippingIDs, ByRef Value As Object) As cRetval
        Dim FoundShippingID As Object = ""

        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.Shipping_SelectField(Field.ToString, ShippingID), Value, "U") Then
            Return New cRetval(eRetval.Error, "Error retrieving Shipping ID field " & Field.ToString & ".")
        End If

        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.Shipping_SelectField(eHZP_ShippingIDs.HZ_ShippingID.ToString, ShippingID), FoundShippingID, "U") Then
            Return New cRetval(eRetval.Error, "Error retrieving Shipping ID field " & Field.ToString & ".")
        Else
            If FoundShippingID Is Nothing Then
                Return New cRetval(eRetval.Invalid, $"{ShippingID} is not a valid Shipping ID.")
            End If
        End If

        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' A null or empty field comes back as "", and any other value is trimmed. For example, "ABC  "
    ''' becomes "ABC". Value is left unchanged when the lookup fails.
    ''' </summary>
    Public Shared Function GetStringField(ShippingID As String, Field As eHZP_ShippingIDs, ByRef Value As String) As cRetval
        Dim Result As Object = Nothing
        r = GetField(ShippingID, Field, Result)
        If Not r.IsValid Then
            Return r
        End If
        If String.IsNullOrEmpty(CType(Result, String)) Then
            Result = ""
        End If

        Value = Result.ToString.Trim
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function Exists(ShippingID As String, WhereShipState As eShipState, Optional WhereSiteShipped As String = Nothing,
                                  Optional WhereShipBulkType As cEnums.eShipBulkType = cEnums.eShipBulkType.Any) As cRetval
        'checks to see if a shipping id exists

        Dim FieldList As New HZP_ShipmentsFieldList
        ' Only the three fields tested below are loaded, which keeps the row query narrow.
        FieldList.AddRange({eHZP_ShippingIDs.HZ_SiteShipped, eHZP_ShippingIDs.HZ_DateTimeShipped, eHZP_ShippingIDs.HZ_BulkUnit})
        Dim shipment As HZP_ShippingIDs = Nothing
        r = GetRow(ShippingID, shipment, FieldList)
        If Not r.IsValid Then
            Return r
        End If

        ' The site filter applies only when a site is given. Only the argument is trimmed, not the
        ' stored value, and the match ignores case.
        If Not String.IsNullOrEmpty(WhereSiteShipped) AndAlso shipment.HZ_SiteShipped <> WhereSiteShipped.Trim Then
            Return New cRetval(eRetval.Invalid, $"The Site of Shipment {ShippingID} is not {WhereSiteShipped}; it is {shipment.HZ_SiteShipped}.")
        End If


        ' Or does not short-circuit here, so both sides are evaluated, which is harmless because
        ' both are plain comparisons.
        If WhereShipState = eShipState.Shipped And Not shipment.HZ_DateTimeShipped.HasValue Then
            Return New cRetval(eRetval.Invalid, $"Shipment {ShippingID} has not been shipped.")
        End If

        If WhereShipState = eShipState.UnShipped And shipment.HZ_DateTimeShipped.HasValue Then
            Return New cRetval(eRetval.Invalid, $"Shipment {ShippingID} has been shipped.")
        End If

        ' A shipment counts as bulk when HZ_BulkUnit is non-empty. In VB a Nothing string equals
        ' "", so a null bulk unit reads as non-bulk.
        If WhereShipBulkType = cEnums.eShipBulkType.Bulk And shipment.HZ_BulkUnit = "" Then
            Return New cRetval(eRetval.Invalid, $"Invalid Shipment.Shipment {ShippingID} is a Non-Bulk Shipment.")
        End If

        If WhereShipBulkType = cEnums.eShipBulkType.NonBulk And shipment.HZ_BulkUnit <> "" Then
            Return New cRetval(eRetval.Invalid, $"Invalid Shipment.Shipment {ShippingID} is a Bulk Shipment.")
        End If

        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Valid means no tracked item in the unit belongs to a shipment other than ShippingID. The
    ''' scalar query returns nothing or "0" when there is no such item.
    ''' </summary>
    Public Shared Function UnitHasNoItemsInAnotherShipment(Unit As String, ShippingID As String) As cRetval
        Dim TrackedItemAndShpiIDInAnotherShipment As Object = Nothing
        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.TrackedItem_SelectFirstTrackIDAndShipIDInUnitInAnotherShipment(Unit, ShippingID), TrackedItemAndShpiIDInAnotherShipment, "U") Then
            Return New cRetval(eRetval.Error, "Error checking for Tracked Items in Unit " & Unit.Trim & " that are assigned to a shipment other than " & ShippingID & ".")
        End If

        If TrackedItemAndShpiIDInAnotherShipment Is Nothing Then
            Return New cRetval(eRetval.Valid)
        End If

        If TrackedItemAndShpiIDInAnotherShipment.ToString = "0" Then
            Return New cRetval(eRetval.Valid)
        End If

        ' Any other result is expected as "item,shipment". For example, "T1,S2" is reported as
        ' Item T1 in Shipment S2. A value without a comma would make index 1 fail.
        Dim TIandSPIDA() As String = TrackedItemAndShpiIDInAnotherShipment.ToString.Split(CChar(","))

        Return New cRetval(eRetval.Invalid, $"Unit {Unit.Trim} contains a Tracked Item in a Shipment other than {ShippingID.Trim}: Item {TIandSPIDA(0).Trim} is in Shipment {TIandSPIDA(1).Trim}.")
    End Function

    ''' <summary>
    ''' Without a field list, a new empty HZP_ShipmentsFieldList is used, and its List(True) output
    ''' decides which columns are selected. Callers then read only the fields they asked for from
    ''' drShippingID.
    ''' </summary>
    Public Shared Function GetRow(ShippingID As String, ByRef drShippingID As HZP_ShippingIDs,
                                  Optional FieldList As HZP_ShipmentsFieldList = Nothing) As cRetval
        If FieldList Is Nothing Then FieldList = New HZP_ShipmentsFieldList

        Dim ShipmentsTable As New List(Of HZP_ShippingIDs)

        If Not IMECdb.ExecuteQuery(SQLs.Query.Shipping_SelectField(FieldList.List(True), ShippingID), ShipmentsTable, "U") Then
            Return New cRetval(eRetval.Error, "Error validating the Shipment ID.  Check the event log for details.")
        End If

        ' Zero rows means the ID is unknown, so the result is Invalid, not Error. drShippingID
        ' stays untouched in that case.
        If ShipmentsTable.Count = 0 Then
            Return New cRetval(eRetval.Invalid, $"Shipment ID {ShippingID} does not exist.")
        End If

        drShippingID = ShipmentsTable(0)  'just use the first & only row

        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' This is called after the contents of a shipment change, so documentation produced earlier is
    ''' marked invalid.
    ''' </summary>
    Public Shared Async Function SetDocumentationInvalid(ShippingID As String) As Task(Of cRetval)
        If Not Await SQLs.Update.Shipping_SetShippingDocumentationToBeInvalid(ShippingID) Then
            Return New cRetval(eRetval.Error, $"Error setting Documentation to Invalid for Shipment {ShippingID}.")
        End If

        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Async Function AddStorageUnitToShipment(ShippingID As String, Unit As String,
                                                          ShipBulkType As cEnums.eShipBulkType,
                                                          AllowUnquantifiedOrUnclassifiedWaste As Boolean,
                                                          Optional PerformAuditing As Boolean = False,
                                                          Optional AllowEmptyUnit As Boolean = False,
                                                          Optional TransferWasteToBulkContainerIfBulkShipment As Boolean = False,
                                                          Optional RestrictEmptyContainersThatAreDirtyAndRequireCleaning As Boolean = False) As Task(Of cRetval)
        Dim ErrorText As String = ""

        ' IDs are upper-cased and trimmed once here, so every later query, audit record and
        ' message uses the same form.
        ShippingID = ShippingID.ToUpper.Trim
        Unit = Unit.ToUpper.Trim

        ' The shipment must still be unshipped and must match the requested bulk type before
        ' anything else is checked.
        r = Exists(ShippingID, eShipState.UnShipped, , ShipBulkType)
        If Not r.IsValid Then
            Return r
        End If

        Dim drShipment As HZP_ShippingIDs = Nothing
        Dim FieldList As New HZP_ShipmentsFieldList
        FieldList.AddRange({eHZP_ShippingIDs.HZ_BulkUnit, eHZP_ShippingIDs.HZ_ProducingSite, eHZP_ShippingIDs.HZ_Hazardous})
        r = GetRow(ShippingID, drShipment, FieldList)
        If Not r.IsValid Then
            Return r
        End If

        'validate the Unit Row
        Dim QuanStatus As cEnums.eQuanStatus
        ' Strict mode accepts only quantified units. Allowing unquantified or unclassified waste
        ' widens this to Any.
        If AllowUnquantifiedOrUnclassifiedWaste Then
            QuanStatus = cEnums.eQuanStatus.Any
        Else
            QuanStatus = cEnums.eQuanStatus.Quantified
        End If
        Dim FillStatus As cEnums.eFillStatus = cEnums.eFillStatus.NotEmpty
        If AllowEmptyUnit Then FillStatus = cEnums.eFillStatus.Any
        ' The unit must be at the shipment's producing site and not already in a shipment. Fill
        ' and quantification status come from the options chosen above.
        r = Await cUnit.ExistsAsync(Unit, drShipment.HZ_ProducingSite, Nothing, cEnums.eShipStatus.NotInShipment,
                             FillStatus, QuanStatus, Nothing, Not AllowUnquantifiedOrUnclassifiedWaste,
                             Nothing, Nothing, False, False)
        If Not r.IsValid Then
            Return r
        End If

        'if requiring empty containers to not be dirty that need to be cleaned
        If AllowEmptyUnit AndAlso RestrictEmptyContainersThatAreDirtyAndRequireCleaning Then
            ' The cleaning test applies only when empty units are allowed and the unit really is
            ' empty. It rejects a container whose Clean is N and CleaningNeeded is Y, with case
            ' and spaces ignored.
            If cUnit.IsEmpty(Unit).IsValid() Then
                Dim rResult = Await cUnit.GetContainerObject(Unit)
                If Not rResult.Item1.IsValid Then
                    Return rResult.Item1
                End If
                If rResult.Item2.HZ_Clean.ToUpper.Trim = "N" AndAlso rResult.Item2.HZ_CleaningNeeded.ToUpper.Trim = "Y" Then
                    ErrorText = String.Format(My.Resources.ResourcesNew.MSG_Container_X_is_empty_but_dirty_and_requires_cleaning, Unit)
                    Return New cRetval(eRetval.Invalid, ErrorText)
                End If
            End If
        End If

        Dim WasteClass As String = Nothing
        ' IsHazardous reports Valid for hazardous waste and Invalid for non-hazardous, filling
        ' WasteClass for the error message. Only an Error result stops processing at this point.
        Dim HazardousResult As cRetval = cUnit.IsHazardous(Unit, WasteClass)

        If HazardousResult.IsError Then
            Return HazardousResult
        End If

        ' A hazardous shipment takes units of either kind, while a non-hazardous shipment rejects
        ' hazardous units.
        If drShipment.HZ_Hazardous = "Y" Then
            If HazardousResult.IsInvalid Then
                'ok
            End If
        ElseIf HazardousResult.IsValid Then
            Return New cRetval(eRetval.Invalid, $"Shipment {ShippingID} is non-hazardous but you are attempting to add the hazardous waste {WasteClass}." & "Transaction Cancelled.")
        End If

        ' A unit partly assigned elsewhere is refused, so no tracked item ends up in two
        ' shipments.
        r = UnitHasNoItemsInAnotherShipment(Unit, ShippingID)
        If Not r.IsValid Then
            Return r
        End If

        r = cUnitStatus.IsExternalUseAllowedForUnit(Unit)
        If Not r.IsValid Then
            Return r
        End If

        'if trasfering waste to a bulk container
        If TransferWasteToBulkContainerIfBulkShipment AndAlso Not String.IsNullOrWhiteSpace(drShipment.HZ_BulkUnit) Then
            ' The bulk unit is checked as unshipped at the producing site and tied to this
            ' ShippingID.
            r = Await cUnit.ExistsAsync(drShipment.HZ_BulkUnit, drShipment.HZ_ProducingSite, Nothing, cEnums.eShipStatus.Unshipped,
                             cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, ShippingID, False,
                             Nothing, Nothing, False, False)
            If Not r.IsValid Then
                Return r.PrefixWith("The Bulk Unit for Shipment " & ShippingID & " is not valid.")
            End If

            ' The unit's tracked items are assigned to the shipment before their contents are
            ' moved into the bulk unit.
            If Not Await SQLs.Update.Shipping_AddAllTrackedItemsInStorageUnitToShipment(Unit, ShippingID) Then
                Return New cRetval(eRetval.Error, "Error setting the contents of Storage Unit " & Unit & " to Shipment " & ShippingID & ".")
            End If

            'transfer contents of unit to Bulk Shipment's bulk unit
            r = Await cUnit.TransferContents(Unit, drShipment.HZ_BulkUnit)
            If Not r.IsValid Then
                Return r.PrefixWith("Error transferring contents of Unit " & Unit & " to Bulk Unit " & drShipment.HZ_BulkUnit)
            End If

            'log the unit's contents transfer
            r = Await cAuditing.cSystemHistory.RecordStorageUnitAddedToBulkShipment(Unit, drShipment.HZ_ProducingSite, ShippingID, drShipment.HZ_BulkUnit, "")

            'log the empty unit
            r = Await cAuditing.cSystemHistory.RecordStorageUnitsCombined(Unit, drShipment.HZ_BulkUnit, drShipment.HZ_ProducingSite,
                                                                          "Transfer to Bulk Shipment (" & ShippingID & ") Bulk Unit (" & drShipment.HZ_BulkUnit & ")")
            ' Only the result of the units-combined history record is checked. The added-to-bulk
            ' record's result is replaced by it.
            If Not r.IsValid Then
                Return r
            End If
        Else
            'assign the unit and all tracked items in the unit to the shipment
            If Not Await SQLs.Update.Shipping_AddStorageUnitToShipment(Unit, ShippingID) Then
                Return New cRetval(eRetval.Error, $"Error adding the Storage Unit to the Shipment.")
            End If

            If Not Await SQLs.Update.Shipping_AddAllTrackedItemsInStorageUnitToShipment(Unit, ShippingID) Then
                Return New cRetval(eRetval.Error, "Error setting the contents of Storage Unit " & Unit & " to Shipment " & ShippingID & ".")
            End If

            'log the unit's shipment assignment
            r = Await cAuditing.cSystemHistory.RecordStorageUnitAddedToShipment(Unit, drShipment.HZ_ProducingSite, ShippingID, "")
            If Not r.IsValid Then
                Return r
            End If
        End If

        ' Every successful addition, bulk or not, ends by marking the shipment's documentation
        ' invalid.
        r = Await SetDocumentationInvalid(ShippingID)
        If Not r.IsValid Then
            Return r
        End If

        Return New cRetval(eRetval.Valid)
    End Function

End Class
