' Reads and updates tracked waste items, which are the tracking-ID rows of the tracking tables.
' Reads either build SELECTs from a field list or run single-value queries against the table
' picked by SQLs.eTrackingID; the HZP_ target is the one the messages call "active". Writes go
' through SQL helper calls or through the IStoreManager that DependencyService resolves. Most
' methods return a cRetval where Error means a query failed, Invalid means nothing matched and
' Valid means success. Under Option Compare Text, every string comparison with = here ignores
' case, so "y" equals "Y".
Option Compare Text 'This should always be the first line of code in every .vb file

Imports Xamarin.Forms
Imports HazMat.DataStore.Abstractions
Imports HazMat.DataObjects

Public Class cTrackedItem

#Region "Variables"
    Private Shared bRecordExists As Boolean
    Private Shared o As Object = Nothing
    ''' <summary>
    ''' Shared SQL text buffer used by the two unit-conversion functions; each call overwrites it
    ''' before running its query.
    ''' </summary>
    Private Shared sSQL As String = ""

#End Region

    'Purpose: 	Database and field enum list
    '----------------------------------------------------------------------------------------------------------------
    Public Class TrackingIDFieldList
        Inherits cFieldList(Of eHZT_TrackingID)

        ''' <summary>
        ''' Binds the field list to the HZT_TrackingID table name; columns are named by
        ''' eHZT_TrackingID members.
        ''' </summary>
        Public Sub New()
            MyBase.New("HZT_TrackingID")
        End Sub
    End Class


#Region "Functions   WITH Field List Function/Sub(FunctionName(ByRef dtItems as DataTable, FieldList as StringList, WhereClauses as String, OrderByClauses as string    AND/OR   Table as System.Data.DataTable)"

    '''   NOMENCLATURE:      GetRows()
    '----------------------------------------------------------------------------------------------------------------
    Public Shared Function GetRows(ByRef dtItems As List(Of HZP_TrackingID), ByVal FieldList As TrackingIDFieldList, Optional ByVal WhereClause As String = "", Optional ByVal OrderByClause As String = "", Optional ByVal Target As SQLs.eTrackingID = SQLs.eTrackingID.HZP_TrackingID) As cRetval
        'Purpose: 	Retrieves records from the Data Base and places them into the DataTable

        If (FieldList Is Nothing) Then
            ' A missing field list is replaced by a default list for the same table, so the SELECT
            ' below always has a field source.
            FieldList = New TrackingIDFieldList
        End If

        ' Target's enum name is used as the table name in the generated SELECT, so enum members
        ' must match real table names. The rows fill dtItems through ByRef.
        If Not IMECdb.ExecuteQuery(HazMatDLL.SQLs.Query.Select(Target.ToString, FieldList.List(False), WhereClause, OrderByClause, Nothing), dtItems, "U") Then
            Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_Selecting_Tracked_Items)
        End If
        ' Failure and emptiness are kept apart: a failed query returns Error, while a successful
        ' query with zero rows returns Invalid.
        If dtItems.Count = 0 Then
            Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_No_Applicable_Tracked_Items_Found)
        End If

        Return New cRetval(eRetval.Valid)
    End Function


    ''' <summary>
    ''' Member names are passed through ToString as column names (GetField uses Field.ToString), so
    ''' renaming a member changes the SQL and must match the database column.
    ''' </summary>
    Public Enum eHZT_TrackingID
        HZ_TrackingID
        HZ_ShippingID
        HZ_DispositionID
        HZ_ShippingSeq
        HZ_Qty
        HZ_OriginalQty
        HZ_ShippedQty
        HZ_OriginalUOM
        HZ_OriginalDate
        HZ_Order
        HZ_Project
        HZ_Sample
        HZ_Product
        HZ_SiteCreated
        HZ_ZoneCreated
        HZ_Waste
        HZ_Unit
        HZ_Determination
        HZ_SplitFrom
        HZ_DisposalCost
        HZ_LaborCost
        HZ_OverheadCost
        HZ_InterSiteTransitCost
        HZ_InternalCost
        HZ_Year
        HZ_HowCompleted
        HZ_LotNumber
        HZ_LabSmallYorN
        HZ_OriginalPhantom
        HZ_DRCode
        HZ_ShipDispDate
        HZ_LastUnit
        HZ_DateTimeCompliance
        HZ_StateCode
        HZ_ContainerCode
        HZ_RevenuePerUOM
        HZ_BusinessUnit
        HZ_WIMS_OriginalJobTicketNo
        HZ_WIMS_CurrentJobTicketNo
        HZ_WIMS_PreviousJobTicketNo
        HZ_DisposalRouteID
        HZ_ReceiptComment
        HZ_PreviousSite
    End Enum

#End Region

#Region "Functions   WITHOUT Field List Function/Sub(FunctionName(TrackingID, cTrackedItem.eHZT_TrackingID.Field, ByRef String/Decimal Value,   Target(HZP_ or HZT_)   )"


    '''   NOMENCLATURE:      GetField()
    '----------------------------------------------------------------------------------------------------------------
    Private Shared Function GetField(ByVal TrackingID As String, ByVal Field As eHZT_TrackingID, ByVal Target As SQLs.eTrackingID, ByRef Value As Object) As cRetval
        'Purpose: 	Gets the value of a field into the Value

        'IF THE Field VALUE IS NOT FOUND
        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.TrackedItem_SelectField(Field.ToString, TrackingID, Target), Value, "U") Then
            ' The first scalar query has already filled Value with the requested column. A failed
            ' query stops here before the existence check.
            Return (New cRetval(eRetval.Error, (String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Tracked_Item_Field, Field.ToString))))
        Else

            'IF THE TRACKING_ID EXISTS IN THE TABLE
            Dim TrackingIDValue As Object = ""

            ' A second lookup reads the key column itself, because a Nothing in Value cannot tell
            ' a missing row apart from a row whose requested column is null.
            If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.TrackedItem_SelectField(eHZT_TrackingID.HZ_TrackingID.ToString, TrackingID, Target), TrackingIDValue, "U") Then
                Return (New cRetval(eRetval.Error, (String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Tracked_Item_Field, Field.ToString))))
            End If

            'BUILD NOT FOUND RETURN
            Dim TrackedItemType As String = ""
            ' The word is inserted into the messages below, so only HZP_ lookups read "an active";
            ' for other targets the placeholder is left blank.
            If Target = SQLs.eTrackingID.HZP_TrackingID Then TrackedItemType = "an active "

            'IF VALUE WAS RETRIEVED BUT THE TRACKED ID DOES NOT EXIST
            If TrackingIDValue Is Nothing Then
                ' No key came back, so the row does not exist in Target. Value stays whatever the
                ' first query set and should not be used.
                Return (New cRetval(eRetval.Invalid, (String.Format(My.Resources.ResourcesNew.ERROR_Item_is_not_Tracked_Item, TrackingID, TrackedItemType))))
            End If

            'RETURN SUCCESS
            Return (New cRetval(eRetval.Valid, (String.Format(My.Resources.ResourcesNew.ERROR_item_is_Already_Tracked_Item, TrackingID, TrackedItemType))))
        End If
    End Function

    '''   NOMENCLATURE:      GetStringField(Change name of field)  - If you're getting more than one field, use a field list and write another function/sub.
    '----------------------------------------------------------------------------------------------------------------
    Public Shared Function GetStringField(ByVal TrackingID As String, ByVal Field As eHZT_TrackingID, ByRef Value As String, Optional ByVal Target As SQLs.eTrackingID = SQLs.eTrackingID.HZP_TrackingID) As cRetval
        'Purpose: 	Gets the value of a field into the Value

        Dim oValue As Object = Nothing
        ' A non-valid result from GetField (query error or missing row) is returned unchanged,
        ' message included.
        mRetVal.r = GetField(TrackingID, [Field], Target, oValue)
        If Not mRetVal.r.IsValid Then Return mRetVal.r

        ' A null or empty field becomes "", so a successful call always hands the caller a
        ' non-Nothing string. GetField's message is dropped in favor of a plain Valid.
        If String.IsNullOrEmpty(oValue) Then oValue = ""
        Value = oValue.ToString()
        Return New cRetval(eRetval.Valid)
    End Function


    ''
    ''In Import, have to import when the tracked item already exists.  These functions are for that.
    ''
    Public Shared Function GetTheTrackedItemsWeightInSpecifiedUOM(ByVal TrackingID As String,
                                                                  ByVal NewUOM As String,
                                                                  ByRef WeightOfTrackedItemInNewUOM As Decimal) As cRetval
        Dim sMessage As String = ""
        Dim value As Object = Nothing

        ' Zeroed first, so callers see 0 on an error and also when no conversion row matches.
        WeightOfTrackedItemInNewUOM = 0

        ' Joins the tracking row to its waste master row, then to the UOM row that converts from
        ' the master's UOM to NewUOM, and multiplies. Example: HZ_Qty 10 with HZ_ConvFactor 0.5
        ' gives 5. Inputs are trimmed and upper-cased, and single quotes are doubled to keep them
        ' inside the SQL literals.
        sSQL = String.Format("SELECT COALESCE((ti.HZ_Qty * uom.HZ_ConvFactor), 0) AS ConvertedQty " _
                                & "FROM HZP_TrackingID ti " _
                                & "JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste " _
                                & "JOIN HZT_UOM uom ON UPPER(uom.HZ_UOM) = UPPER(wm.HZ_UOM) AND UPPER(uom.HZ_ToUOM) = '{0}' " _
                                & "WHERE UPPER(ti.HZ_TrackingID) = '{1}'",
                                 NewUOM.ToUpper.Trim.Replace("'", "''"), TrackingID.ToUpper.Trim.Replace("'", "''"))

        If Not IMECdb.ExecuteScalar(Of String)(sSQL, value, "U") Then
            sMessage = String.Format("Error converting the Waste Item's ({0}) weight/volume into the UOM ({1}).", TrackingID.ToUpper.Trim, NewUOM.ToUpper.Trim)
            Return (New cRetval(eRetval.Error, (sMessage)))
        End If

        ' With no matching tracking, waste master or conversion row the query returns no row, so
        ' value stays Nothing. The output keeps 0 and the result is still Valid.
        If value IsNot Nothing Then
            WeightOfTrackedItemInNewUOM = CType(value, Decimal)
        End If

        Return New cRetval(eRetval.Valid)
    End Function


    Public Shared Function ConvertWeightBackIntoTrackedItemsWasteMasterUOM(ByVal TrackingID As String,
                                                                           ByVal UOMToConvertBackFrom As String,
                                                                           ByVal WeightInUOMToConvertBackFrom As Decimal,
                                                                           ByRef WeightConvertedBackIntoTrackedItemsWasteMasterUOM As Decimal) As cRetval
        Dim sMessage As String = ""
        Dim value As Object = Nothing

        WeightConvertedBackIntoTrackedItemsWasteMasterUOM = 0
        ' Inverse of GetTheTrackedItemsWeightInSpecifiedUOM: it uses the same join but divides by
        ' the factor, so 5 with factor 0.5 becomes 10. The weight is written with InvariantCulture
        ' so the SQL always gets a period decimal separator, as in "2.5", whatever the current
        ' culture.
        sSQL = String.Format("SELECT COALESCE(({0} / uom.HZ_ConvFactor), 0) AS ConvertedQty " _
                                & "FROM HZP_TrackingID ti " _
                                & "JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste " _
                                & "JOIN HZT_UOM uom ON UPPER(uom.HZ_UOM) = UPPER(wm.HZ_UOM) AND UPPER(uom.HZ_ToUOM) = '{1}' " _
                                & "WHERE UPPER(ti.HZ_TrackingID) = '{2}'",
                                 WeightInUOMToConvertBackFrom.ToString(System.Globalization.CultureInfo.InvariantCulture).Trim, UOMToConvertBackFrom.ToUpper.Trim.Replace("'", "''"), TrackingID.ToUpper.Trim.Replace("'", "''"))

        If Not IMECdb.ExecuteScalar(Of String)(sSQL, value, "U") Then
            sMessage = String.Format("Error converting the weight/volume for the Waste Item ({0}) back into the Waste Item's [Waste Master UOM].", TrackingID.ToUpper.Trim)
            Return (New cRetval(eRetval.Error, (sMessage)))
        End If

        ' As in the forward conversion, no matching row leaves the output at 0 and still returns
        ' Valid.
        If value IsNot Nothing Then
            WeightConvertedBackIntoTrackedItemsWasteMasterUOM = CType(value, Decimal)
        End If

        Return New cRetval(eRetval.Valid)
    End Function

    '''   NOMENCLATURE:	  GetWasteCodeOfTrackedItemByUnit()
    '----------------------------------------------------------------------------------------------------------------
    Public Shared Function GetWasteCodeOfTrackedItemByUnit(ByVal StorageUnit As String, ByRef WasteCode As String) As cRetval

        Dim Value As Object = Nothing
        ' The query helper takes a single storage unit and yields one waste code; on this Error
        ' path WasteCode is left unassigned.
        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.TrackedItem_FirstWasteInUnit(StorageUnit), Value, "U") Then
            Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_Lookup_of_Tracked_Item_by_Storage_Unit_Failed & ": cTrackedItem\GetWasteCodeOfTrackedItemByUnit")
        Else
            'if value was retrieved but the tracked id does not exist
            If Value Is Nothing Then
                ' WasteCode is cleared on Invalid so callers never read a stale code; a found code
                ' is trimmed below.
                WasteCode = ""
                Return (New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_No_Tracked_Item_Found_for_Storage_Unit, StorageUnit)))
            End If

            'Return success
            WasteCode = Value.ToString.Trim()
            Return New cRetval(eRetval.Valid)
        End If
    End Function


#End Region

    Public Shared Async Function Insert(ByVal sTrackingID As String, ByVal sOriginalQty As Decimal, ByVal sQty As Decimal, ByVal sOriginalUOM As String, ByVal sSite As String, ByVal sZone As String, ByVal sWaste As String, ByVal sUnit As String, ByVal sOriginalPhantom As String, ByVal sDRCode As String, Optional ByVal SysHisComment As String = "", Optional ByVal StateCode As String = "", Optional ByVal ContainerCode As String = "", Optional ByVal CreateSystemHistoryRecord As Boolean = True) As Task(Of cRetval)
        'Purpose: 	Inserts a new record into the Tracking ID table.

        Dim bResult As Boolean = Await HazMatDLL.SQLs.Insert.TrackingID_CreateEntryInTrackingIDTable(sTrackingID, sOriginalQty, sQty, sOriginalQty, sOriginalUOM, "", "", "", "", "", "", 0,
                                                                                                      sZone, sSite, sWaste, sUnit, "", 0, 0, 0, 0, 0, DateTime.Now.Year.ToString,
                                                                                                      "", "", "", sOriginalPhantom, sDRCode, 0, "", "", "", "", "", "", "", True, ContainerCode, StateCode)
        ' A failed insert returns Invalid with no message, and no history record is written.
        If Not bResult Then Return (New cRetval(eRetval.Invalid))

        ' The WG history entry is written only after a successful insert and only when requested.
        ' The returned status reflects the insert alone.
        If CreateSystemHistoryRecord = True Then
            'Add the tracked item to the SYSTEM HISTORY screen as a WG (waste generated) event
            mRetVal.r = Await cAuditing.cSystemHistory.RecordWasteGenerated(sTrackingID, sUnit, sSite, sOriginalQty, sOriginalUOM, SysHisComment)
            mRetVal.r.IsValid()
        End If

        Return (New cRetval(eRetval.Valid))
    End Function

    ''' <summary>
    ''' Writes the same original date to every record the store returns for TrackingID. A supplied
    ''' date is stored as given, with no UTC conversion, unlike SetDateTimeCompliance.
    ''' </summary>
    Public Shared Async Function SetOriginalDateAsync(ByVal TrackingID As String, ByVal newDatetime As Date?) As Task(Of cRetval)
        Dim listTrackingIds As List(Of HZP_TrackingID)

        Dim StoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
        listTrackingIds = Await StoreManager.TrackingidStore.GetTrackingID(TrackingID)

        ' When no records match, the loop does nothing and the method still returns Valid.
        For index = 0 To listTrackingIds.Count - 1 Step 1
            ' A missing date falls back to UTC, as in SetDateTimeCompliance.
            listTrackingIds(index).HZ_OriginalDate = If(newDatetime.HasValue, newDatetime, Date.UtcNow)
            Await StoreManager.TrackingidStore.UpdateAsync(listTrackingIds(index))
        Next
        Return New cRetval(eRetval.Valid)
    End Function

#Region "Time Zone Conversion"
    ''' <summary>
    ''' Normalizes the compliance date to UTC before storing it. A supplied value goes through
    ''' cTimeZone.ConvertToUTC, and a missing one becomes the current UTC time.
    ''' </summary>
    Public Shared Async Function SetDateTimeCompliance(ByVal TrackingID As String, ByVal ComplianceDate As Date?) As Task(Of cRetval)
        Dim listTrackingIds As List(Of HZP_TrackingID)

        If ComplianceDate.HasValue Then
            ComplianceDate = cTimeZone.ConvertToUTC(ComplianceDate.Value)
        Else
            ComplianceDate = Date.UtcNow
        End If

        Dim StoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
        listTrackingIds = Await StoreManager.TrackingidStore.GetTrackingID(TrackingID)

        ' The same converted value is written to each matched record, one UpdateAsync per record.
        For index = 0 To listTrackingIds.Count - 1 Step 1
            listTrackingIds(index).HZ_DateTimeCompliance = ComplianceDate
            Await StoreManager.TrackingidStore.UpdateAsync(listTrackingIds(index))
        Next

        Return New cRetval(eRetval.Valid)
    End Function


#End Region

    ''' <summary>
    ''' Delegates the unit, quantity and UOM update for WhereTrackingID to the SQL helper and turns
    ''' a false result into Error with a message.
    ''' </summary>
    Public Shared Async Function UpdateAsync(ByVal WhereTrackingID As String, ByVal Unit As String, ByVal Qty As Decimal, ByVal UOM As String) As Task(Of cRetval)
        'Purpose:   Sets a Tracking ID's Qty and Unit

        Dim bResult = Await SQLs.Update.TrackedItem_Update(WhereTrackingID, Unit, Qty, UOM)
        If Not bResult Then Return (New cRetval(eRetval.Error, "Error updating Tracked Item " & WhereTrackingID & ": cTrackedItem.SetQtyAndUnit"))

        Return (New cRetval(eRetval.Valid))
    End Function

    ''' <summary>
    ''' Sets the quantity of a tracked item and, for a quantified waste, rescales each component row
    ''' first. Row 0 of the query result is treated as the parent and rows 1 onward as components.
    ''' </summary>
    Public Shared Async Function SetItemQty_And_OriginalQtyAndUOM(ByVal TrackingID As String, ByVal Quantity As Decimal, ByVal WasteMasterUOM As String, ByVal OriginalQty As Decimal, ByVal OriginalUOM As String) As Task(Of cRetval)
        Dim ListOfTrackingItems As List(Of HZP_TrackingID) = Nothing

        'IF THE TRACKING ID IS A REGULAR WASTE OR A PARENT WASTE IN A QUANTIFIED WASTE
        If Not IMECdb.ExecuteQuery(SQLs.Query.TrackedItem_SelectTrackedItemAndAnyComponents(TrackingID), ListOfTrackingItems, "U") Then
            Return (New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Selecting_Tracked_Item, TrackingID)))
        Else
            'IF THE TRACKING ID DOES NOT EXIST
            If (ListOfTrackingItems.Count = 0) Then
                ' No rows means the tracking ID does not exist; nothing is updated.
                Return (New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Tracked_Item_not_Found, TrackingID.Trim)))

                'IF MORE THAN ONE ITEM WAS FOUND, MUST BE A QUANTIFIED WASTE
            ElseIf ListOfTrackingItems.Count > 1 Then
                ' The parent's waste code is read from row 0, which assumes the query returns the
                ' parent first; it selects the bill-of-waste component list.
                Dim WasteCode As String = ListOfTrackingItems(0).HZ_Waste.ToString
                Dim ComponentWasteList As List(Of HZP_Bill_of_Waste) = Nothing
                Dim ComponentWasteItem As List(Of HZP_Bill_of_Waste) = Nothing
                Dim ComponentTrackingID As String = ""
                Dim componentWasteCode As String = ""

                'CREATE A LIST OF ALL COMPONENT WASTES IN THIS QUANTIFIED WASTE EXCEPT THE 1ST LINE (PARENT)
                mRetVal.r = cBillOfWaste.GetComponentWasteCodes(ComponentWasteList, WasteCode, Nothing)
                ' If the component list cannot be loaded, the components are left unchanged but
                ' the parent is still updated below.
                If mRetVal.r.IsValid Then

                    'CYCLE THROUGH ALL OF THE WASTES IN THE QW EXCEPT THE 1ST LINE (PARENT)
                    For index As Integer = 1 To ListOfTrackingItems.Count - 1 Step 1
                        ComponentTrackingID = ListOfTrackingItems(index).HZ_Trackingid.ToString.ToString
                        componentWasteCode = ListOfTrackingItems(index).HZ_Waste.ToString().ToString()

                        '****CALCULATE THE WEIGHT IN PER WASTE ITEM***  ********************************************************************
                        ComponentWasteItem = (ComponentWasteList.Where(Function(b) b.HZ_ComponentWaste.ToUpper().Trim() = componentWasteCode.ToUpper())).ToList
                        Dim QtyPerOfAChildOfTheQuntifiedWaste As Decimal

                        'IF QuantityPERISFIXED=Yes, then the QuantityPER is the recorded quantity.  Don't multiply each component x #
                        'of quantified waste boxes.
                        If ComponentWasteItem.Count > 0 Then
                            ' Fixed entries use HZ_QtyPer as is. Otherwise it is multiplied by the
                            ' parent Quantity: QtyPer 2.5 with Quantity 4 gives 10, while a fixed
                            ' entry stays 2.5.
                            If ComponentWasteItem(0).HZ_QtyPerFixed.ToString = "Y" Then
                                QtyPerOfAChildOfTheQuntifiedWaste = (CType(ComponentWasteItem(0).HZ_QtyPer.ToString, Decimal))

                                'QuantityPERISFIXED=No, so QuantityPER(weight of each component waste item) must be multiplied by the #
                                'of quantified waste boxes.
                            Else
                                QtyPerOfAChildOfTheQuntifiedWaste = (CType(ComponentWasteItem(0).HZ_QtyPer.ToString, Decimal) * Quantity)
                            End If

                            '****SET THE NEW WEIGHT  **********************************************************************************************
                            'IF QuantityPERISFIXED=Yes, then the QuantityPER is the recorded quantity.  Don't multiply each component x # of
                            'quantified waste boxes.
                            Dim bResult1 = Await SQLs.Update.TrackedItem_Update_Qty_And_OriginalQtyAndUOM(
                                    ComponentTrackingID, 'New Tracking #
                                    QtyPerOfAChildOfTheQuntifiedWaste.ToString, 'New Quantity
                                    QtyPerOfAChildOfTheQuntifiedWaste.ToString, 'New Original Quantity
                                    OriginalUOM, 'New Original UOM
                                    SQLs.eTrackingID.HZP_TrackingID
                                    )
                            ' The computed value is written as both quantity and original
                            ' quantity. A failure returns at once, before later components and the
                            ' parent are updated.
                            If Not bResult1 Then Return (New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Setting_Quantified_Waste_for_Tracked_Item, ComponentTrackingID.Trim, QtyPerOfAChildOfTheQuntifiedWaste, WasteMasterUOM)))
                        End If

                    Next
                End If
            End If

            '                              ****SET THE PARENT WEIGHT  **********************************************************************************************
            Dim bResult = Await SQLs.Update.TrackedItem_Update_Qty_And_OriginalQtyAndUOM(
                   TrackingID, 'New Tracking #
                   Quantity.ToString, 'New Quantity
                   OriginalQty.ToString, 'New Original Quantity
                   OriginalUOM, 'New Original UOM
                   SQLs.eTrackingID.HZP_TrackingID
                   )
            '******** ********************************************************************************************** ********
            If Not bResult Then Return (New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Setting_Quantified_Waste_for_Tracked_Item, TrackingID.Trim, Quantity, WasteMasterUOM)))

        End If
        ' A single-row item skips the component branch and only gets the parent update above.
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Adds one hazard-code cross-reference row per list entry for TrackingID. Both code and ID are
    ''' upper-cased, and Nothing is kept as Nothing.
    ''' </summary>
    Public Shared Async Function HazardCodes_SetTrackedItemsHazardCodesFromList(ByVal TrackingID As String, ByVal ListOfHazardCodes As List(Of String)) As Task(Of cRetval)

        Dim sError As String = ""
        ' An exception, including one from a Nothing list, becomes an Error result with its
        ' message. Rows inserted before the exception are not removed here.
        Try
            Dim StoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()

            '***************************************************************
            'INSERT ALL OF THE CHOSEN HAZARD CODES FOR THE ASSOCIATED TRACKED ITEM
            For i As Integer = 0 To ListOfHazardCodes.Count - 1 Step 1
                Await StoreManager.XRef_TrackingID_HCodesStore.InsertAsync(
                New HZP_XRef_TrackingID_HCodes() With {
                    .HZ_HCode = ListOfHazardCodes(i)?.ToUpper(),
                    .HZ_TrackingID = If(TrackingID Is Nothing, Nothing, TrackingID.ToUpper())
                        }
                )
            Next

            ' An empty list inserts nothing and still returns Valid.
            Return (New cRetval(eRetval.Valid))
        Catch ex As Exception
            sError = "Exception in [cTrackedItem.HazardCodes_SetTrackedItemsHazardCodesFromList()]. Ex = " & ex.Message
            Return (New cRetval(eRetval.Error, sError))
        End Try
    End Function

End Class
