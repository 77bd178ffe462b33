' Answers questions about one storage unit and the tracked waste items in it by running SQL
' through IMECdb on the "U" connection. Each public method returns a cRetval in which Error means
' the query failed, Invalid means a negative answer and Valid a positive one, with any data passed
' back ByRef. Several methods build on each other: IsClean and IsCleaningNeeded go through
' GetStringField and GetField, IsCleanIfCleaningNeeded goes through GetRow, and three methods read
' the same distinct quantified-status query. SumTheWasteInUnitInSpecifiedUOM drops items whose UOM
' has no conversion row, so AllWasteInUnitCanBeConvertedIntoSpecifiedUOM is meant to be checked
' first. Option Compare Text makes the = and <> string tests below case-insensitive.
Option Compare Text
Option Explicit On

Imports System.Linq
Imports System.Collections.Generic
Imports HazMatDLL.SQLs
Imports HazMat.DataStore.Abstractions
Imports HazMat.Utils
Imports HazMat.DataObjects
Imports Xamarin.Forms

Partial Public Class cUnit
    ''' <summary>
    ''' Shared scalar result written by IsEmpty and GetUOMOfFirstQuantifiedNonComponent; it keeps
    ''' its value between calls, while the other methods declare a local o that hides it.
    ''' </summary>
    Private Shared o As Object = Nothing
    ''' <summary>
    ''' Shared SQL text, overwritten by each call to the two UOM methods near the end of the class.
    ''' </summary>
    Private Shared sSQL As String = ""
    Private Shared storeManager As IStoreManager = DependencyService.[Get](Of IStoreManager)()
    Private Shared msg As String = ""

    ''' <summary>
    ''' Fetches the columns named by FieldList for Unit; drUnit is set only on the Valid path and
    ''' left as passed in on Error or Invalid.
    ''' </summary>
    Public Shared Function GetRow(ByVal Unit As String, ByRef drUnit As HZP_Storage_Units, Optional FieldList As UnitFieldList = Nothing) As cRetval
        If FieldList Is Nothing Then FieldList = New UnitFieldList
        Dim dt As New List(Of HZP_Storage_Units)

        If Not IMECdb.ExecuteQuery(Query.StorageUnit_SelectField(FieldList.List(True), Unit, eStorageUnits.HZP_Storage_Units), dt, "U") Then
            Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_Retrieving_Storage_Unit_Fields)
        End If

        ' No matching row is reported as Invalid rather than Error, so callers can tell an unknown
        ' unit from a failed query.
        If dt.Count = 0 Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Not_Valid_Storage_Unit, Unit))

        ' Only the first row is used if the query returns more than one.
        drUnit = dt(0)
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Returns all the Waste Categories that this Unit can contain.
    ''' </summary>
    ''' <param name="UnitID">
    ''' The Unit ID (HZ_Unit) for which the Waste Categories that the Unit can contain are counted.
    ''' </param>
    ''' <param name="WasteCategories">
    ''' Returns, by reference, the Waste Categories which the UnitID can contain.
    ''' </param>
    ''' <param name="WasteCategoryDescriptionsCommaSeparated">
    ''' Returns, by reference, a comma-separated list of all the Waste Category descriptions for the UnitID.
    ''' </param>
    ''' <returns></returns>
    Public Shared Function Unit_GetWasteCategories(ByVal UnitID As String, ByRef WasteCategories As List(Of HZP_Waste_Category), ByRef WasteCategoryDescriptionsCommaSeparated As String) As cRetval
        ' The description list is built by hand after the query, so a failure partway returns
        ' Error with the text assembled so far left in the ByRef string.
        Dim errMsg As String = ""
        Try
            WasteCategoryDescriptionsCommaSeparated = ""

            ' Only HZ_Description is selected. A Nothing UnitID becomes an empty string, and
            ' single quotes are doubled so the ID stays inside the SQL literal, e.g. A'1 becomes
            ' A''1.
            If Not IMECdb.ExecuteQuery(String.Format("SELECT cat.HZ_Description AS HZ_Description FROM HZP_Storage_Unit_Waste_Category_XRef xref INNER JOIN HZP_Waste_Category cat ON cat.HZ_Category = xref.HZ_Category WHERE xref.HZ_Unit = '{0}'", If(UnitID, "").Replace("'", "''")), WasteCategories, "U") Then
                errMsg = String.Format("[cUnit.Unit_GetWasteCategories()] - " & My.Resources.ResourcesNew.ERROR_Retrieving_Waste_Categories_for_the_Unit, UnitID)
                Return New cRetval(eRetval.Error, errMsg)
            End If

            ' Joins descriptions with ", " except after the last one, e.g. Acid, Base and Solvent
            ' give "Acid, Base, Solvent". A null description throws in ToString and ends in the
            ' Catch below as Error.
            If WasteCategories IsNot Nothing AndAlso WasteCategories.Count > 0 Then
                For i As Integer = 0 To WasteCategories.Count - 1
                    WasteCategoryDescriptionsCommaSeparated &= WasteCategories(i).HZ_Description.ToString
                    If i <> WasteCategories.Count - 1 Then
                        WasteCategoryDescriptionsCommaSeparated &= ", "
                    End If
                Next
            End If

            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            errMsg = "Exception in [cUnit.Unit_GetWasteCategories()]. Ex = " + ex.Message
            Return New cRetval(eRetval.Error, errMsg)
        End Try
    End Function

    ''' <summary>
    ''' Returns only the first non-null segregation code among the unit's waste categories. The
    ''' query has no ORDER BY, so when categories carry different codes, the database decides which
    ''' one comes first.
    ''' </summary>
    Public Shared Function Unit_GetSegregationCode(ByVal UnitID As String, ByRef SegregationCode As String) As cRetval
        Dim errMsg As String = ""
        Dim WasteCategories As List(Of HZP_Waste_Category) = Nothing
        Try
            SegregationCode = ""

            If Not IMECdb.ExecuteQuery(String.Format("SELECT cat.HZ_SegregationCode FROM HZP_Storage_Unit_Waste_Category_XRef xref INNER JOIN HZP_Waste_Category cat ON cat.HZ_Category = xref.HZ_Category WHERE xref.HZ_Unit = '{0}' AND cat.HZ_SegregationCode IS NOT NULL", If(UnitID, "").Replace("'", "''")), WasteCategories, "U") Then
                errMsg = String.Format("[cUnit.Unit_GetSegregationCode()] - " & My.Resources.ResourcesNew.ERROR_Retrieving_Waste_Segregation_Code_for_the_Unit_X, UnitID)
                Return New cRetval(eRetval.Error, errMsg)
            End If
            If WasteCategories IsNot Nothing AndAlso WasteCategories.Count > 0 Then
                ' No matching category leaves SegregationCode as the empty string set above, and
                ' the result is still Valid.
                SegregationCode = WasteCategories(0).HZ_SegregationCode.ToString
            End If

            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            errMsg = "Exception in [cUnit.Unit_GetSegregationCode()]. Ex = " + ex.Message
            Return New cRetval(eRetval.Error, errMsg)
        Finally
            ' The Finally runs after the return value is built. SegregationCode holds its own
            ' string, so clearing the list does not affect it.
            If WasteCategories IsNot Nothing Then
                WasteCategories.Clear()
                WasteCategories = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs two scalar queries: the requested field into Value, then HZ_Unit to prove the row
    ''' exists. A unit whose field is NULL is therefore still Valid with Value Nothing, so a Nothing
    ''' Value alone does not mean the unit is missing.
    ''' </summary>
    Public Shared Function GetField(ByVal Unit As String, ByVal Field As eHZT_Storage_Units, ByRef Value As Object, Optional ByVal Target As eStorageUnits = eStorageUnits.HZP_Storage_Units) As cRetval
        If Not IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_SelectField(Field.ToString, Unit, Target), Value, "U") Then
            Return New cRetval(eRetval.Error, "Error retrieving Storage Unit field " & Field.ToString & ".")
        End If

        Dim UnitID As Object = ""
        ' This second lookup is what separates a missing unit from a NULL field value.
        If Not IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_SelectField(eHZT_Storage_Units.HZ_Unit.ToString, Unit, Target), UnitID, "U") Then
            Return New cRetval(eRetval.Error, "Error retrieving Storage Unit field " & Field.ToString & ".")
        End If

        Dim TargetString As String = ""
        ' TargetString only changes the wording of the Invalid message, e.g. "X is not an active
        ' Storage Unit." for HZP_Storage_Units.
        If Target = eStorageUnits.HZP_Storage_Units Then TargetString = "an active "
        ' Value already holds whatever the first query returned, even on this Invalid path.
        If UnitID Is Nothing Then Return New cRetval(eRetval.Invalid, String.Format("{0} is not {1}Storage Unit.", Unit, TargetString))

        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function GetStringField(ByVal Unit As String, ByVal Field As eHZT_Storage_Units, ByRef Value As String, Optional ByVal Target As eStorageUnits = eStorageUnits.HZP_Storage_Units) As cRetval
        Dim o As Object = Nothing

        ' Error and Invalid from GetField are handed back unchanged.
        mRetVal.r = GetField(Unit, Field, o, Target)
        If Not mRetVal.r.IsValid Then
            Return mRetVal.r
        End If

        ' A NULL field becomes "", and trimming turns "Y " into "Y", so callers comparing with "Y"
        ' get a clear answer.
        If o Is Nothing Then
            o = ""
        End If
        Value = o.ToString.Trim
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function IsActive(ByVal Unit As String, Optional ByRef HZ_DateTimeActive As DateTime = Nothing) As cRetval
        Dim o As Object = Nothing

        ' SQLite's datetime(..., 'unixepoch') turns stored epoch seconds into text such as
        ' "1970-01-01 00:00:00" for 0, which DateTime.Parse then reads. A NULL timestamp comes
        ' back as Nothing.
        If Not IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_SelectField("datetime(HZ_DateTimeActive, 'unixepoch')", Unit, eStorageUnits.HZP_Storage_Units), o, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Could_not_Determine_if_Unit_is_Active, Unit))
        End If

        If o Is Nothing Then Return New cRetval(eRetval.Invalid, String.Format("Unit {0} is not active.", Unit))

        ' The out date is set only when active; otherwise it keeps the caller's value,
        ' DateTime.MinValue for the default.
        HZ_DateTimeActive = DateTime.Parse(CStr(o))
        Return New cRetval(eRetval.Valid, String.Format("Unit {0} is active.", Unit))
    End Function

    Public Shared Function IsShipped(ByVal Unit As String, Optional ByRef HZ_DateTimeShipped As DateTime = Nothing) As cRetval
        Dim o As Object = Nothing

        ' Same pattern as IsActive, applied to HZ_DateTimeShipped.
        If Not IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_SelectField("datetime(HZ_DateTimeShipped, 'unixepoch')", Unit, eStorageUnits.HZP_Storage_Units), o, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Could_not_Determine_if_Unit_is_Shipped, Unit))
        End If
        If o Is Nothing Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.INFO_Unit_is_not_Shipped, Unit))

        HZ_DateTimeShipped = DateTime.Parse(CStr(o))
        Return New cRetval(eRetval.Valid, String.Format(My.Resources.ResourcesNew.INFO_Unit_is_Shipped, Unit))
    End Function

    Public Shared Function IsEmpty(ByVal Unit As String) As cRetval
        ' Uses the shared o. The sum is parsed with the invariant culture, so "0.00" counts as
        ' zero. Valid here means the unit is empty and Invalid means it holds a non-zero quantity.
        If Not IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_SumQty(Unit, True), o, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Failed_to_Sum_Quantity_of_Tracked_Items_in_Storage_Unit, Unit))
        ElseIf Decimal.Parse(o.ToString, Globalization.CultureInfo.InvariantCulture) = 0 Then
            Return New cRetval(eRetval.Valid, "Storage Unit " & Unit.Trim & " is empty.")
        End If
        Return New cRetval(eRetval.Invalid, "Storage Unit " & Unit.Trim & " is not empty.")
    End Function

    Public Shared Function IsClean(ByVal Unit As String) As cRetval
        Dim s As String = ""

        mRetVal.r = GetStringField(Unit, eHZT_Storage_Units.HZ_Clean, s, eStorageUnits.HZP_Storage_Units)
        If Not mRetVal.r.IsValid Then Return mRetVal.r

        ' Only "Y" (any case, because of Option Compare Text) counts as clean; "N", "" and a NULL
        ' column all give Invalid.
        If s = "Y" Then Return New cRetval(eRetval.Valid, "The Storage Unit is clean.")
        Return New cRetval(eRetval.Invalid, "The Storage Unit is dirty.")
    End Function

    Public Shared Function IsCleaningNeeded(ByVal Unit As String) As cRetval
        Dim s As String = ""

        mRetVal.r = GetStringField(Unit, eHZT_Storage_Units.HZ_CleaningNeeded, s, eStorageUnits.HZP_Storage_Units)
        If Not mRetVal.r.IsValid Then Return mRetVal.r

        ' Valid means the unit is flagged as needing cleaning, not that it is clean.
        If s = "Y" Then Return New cRetval(eRetval.Valid, "The Storage Unit gets cleaned.")
        Return New cRetval(eRetval.Invalid, "The Storage Unit does not get cleaned.")
    End Function

    ''' <summary>
    ''' Checks whether the Unit contains Waste that haven't been categorized yet (Classification is Null).
    ''' </summary>
    ''' <param name="Unit">HZ_Unit identifying the Unit that will be checked.</param>
    Public Shared Function IsClassified(ByVal Unit As String) As cRetval
        Dim o As Object = Nothing

        ' Valid only when the count of unclassified items is exactly 0; any positive count gives
        ' Invalid.
        If Not IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_CountUnClassifiedItems(Unit), o, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Could_not_Count_Unclassified_Items_in_Unit, Unit))
        End If
        If Integer.Parse(o.ToString, Globalization.CultureInfo.InvariantCulture) = 0 Then Return New cRetval(eRetval.Valid, String.Format("Unit {0} does not contain Unclassified Waste.", Unit))
        Return New cRetval(eRetval.Invalid, String.Format("Unit {0} contains Unclassified Waste.", Unit))
    End Function

    Public Shared Function GetFirstTrackingID(ByVal Unit As String, Optional ByRef HZ_TrackingID As String = Nothing) As cRetval
        Dim o As Object = Nothing

        ' Error on query failure, Invalid when no tracking ID comes back, otherwise Valid with
        ' HZ_TrackingID filled. The out value is untouched on the first two paths.
        If Not IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_SelectFirstTrackingID(Unit), o, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Could_not_Retrieve_First_Item_in_Unit_is_Active, Unit))
        ElseIf o Is Nothing Then
            Return New cRetval(eRetval.Invalid, String.Format("Unit {0} is empty.", Unit))
        End If
        HZ_TrackingID = o.ToString
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function GetUOMOfFirstQuantifiedNonComponent(ByVal Unit As String, ByRef UOM As String) As cRetval
        ' Uses the shared o; the percentage UOM from cSysParams is passed to the query builder.
        ' UOM is cleared on Invalid and trimmed on Valid.
        If Not IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_UOMOfFirstQuantifiedNonComponent(Unit, cSysParams.HZ_PercentageUOM), o, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Determining_UOM_of_First_Quantified_Item_for_Unit, Unit))
        ElseIf o Is Nothing Then
            UOM = ""
            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Unit_Does_not_Contain_Quantified_Waste, Unit))
        End If
        UOM = o.ToString.Trim
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Returns a list of Waste Numbers in a selected Unit
    ''' </summary>
    ''' <param name="Unit">Identifies the Unit containing the Waste we need to get.</param>
    ''' <param name="dtWastes">Contains a list of Waste contained into the Unit.</param>
    ''' <returns>True if successful.</returns>
    Public Shared Function GetDistinctWastes(ByVal Unit As String, ByRef dtWastes As List(Of HZP_TrackingID)) As cRetval
        ' Only the DISTINCT HZ_Waste column is selected. A unit with no items still returns Valid,
        ' so callers must check dtWastes.Count.
        If Not IMECdb.ExecuteQuery(Query.Select("HZP_TrackingID", "DISTINCT HZ_Waste", "HZ_Unit='" & If(Unit, "").Replace("'", "''") & "'", Nothing, Nothing), dtWastes, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Wastes_in_Unit, Unit))
        End If
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function IsQuantifiedStatus(ByVal Unit As String, ByVal WhereStatus As cEnums.eQuanStatus, ByVal InvalidIfEmpty As Boolean) As cRetval
        ' eQuanStatus.Any answers Valid without touching the database.
        If WhereStatus = cEnums.eQuanStatus.Any Then Return New cRetval(eRetval.Valid)

        Dim al As List(Of dblDistinct)
        al = Nothing
        If Not IMECdb.ExecuteQuery(Query.StorageUnit_SelectDistinctQuantifiedStatus(Unit, cSysParams.HZ_PercentageUOM), al, "U") Then
            Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_Failed_to_Check_Quantified_and_Unquantified_Waste)
        End If
        ' For an empty unit, InvalidIfEmpty decides the answer, since neither state test below
        ' could match.
        If al.Count = 0 Then
            If InvalidIfEmpty Then
                Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Storage_Unit_is_Empty, Unit.Trim))
            Else
                Return New cRetval(eRetval.Valid)
            End If
        End If

        ' If checking if Unit contains Quantified Waste, and it contains no Quantified Waste, then return Invalid (Not Quantified)
        If WhereStatus = cEnums.eQuanStatus.Quantified AndAlso al.FindAll(Function(LookFor As dblDistinct) LookFor.State = "Quantified").Count = 0 Then
            Return New cRetval(eRetval.Invalid, String.Format("Unit {0} does not contain quantified waste.", Unit))

            ' If checking if Unit contains Unquantified Waste, and it contains no Unquantified Waste, then return Invalid (Not Unquantified)
        ElseIf WhereStatus = cEnums.eQuanStatus.Unquantified AndAlso al.FindAll(Function(LookFor As dblDistinct) LookFor.State = "UnQuantified").Count = 0 Then
            Return New cRetval(eRetval.Invalid, String.Format("Unit {0} does not contain unquantified waste.", Unit))
        End If

        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function IsHazardous(ByVal Unit As String, Optional ByRef HazWaste As String = Nothing) As cRetval
        Dim o As Object = Nothing

        If Not IMECdb.ExecuteScalar(Of String)(Query.StorageUnit_Get1stHazardousWaste(Unit), o, "U") Then
            Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_Checking_Hazard_Status_of_Contents)
        ElseIf o IsNot Nothing Then
            HazWaste = o.ToString.Trim
            Return New cRetval(eRetval.Valid, "Storage Unit " & Unit.Trim & " is hazardous (contains Waste " & HazWaste & ").")
        Else
            HazWaste = ""
            Return New cRetval(eRetval.Invalid, "Storage Unit " & Unit.Trim & " is not hazardous.")
        End If
    End Function

    ''' <summary>
    ''' Checks if a particular Unit is a Lab Pack.
    ''' </summary>
    ''' <param name="Unit">The official incoming name of the unit (HZ_Unit).</param>
    ''' <returns></returns>
    Public Shared Function IsLabPack(ByVal Unit As String) As cRetval
        Dim sIsLabPack As String = ""

        mRetVal.r = cUnitTypes.GetStringFieldByUnit(Unit, cUnitTypes.eHZT_Storage_Unit_Types.HZ_IsLabPack, sIsLabPack)
        If Not mRetVal.r.IsValid Then Return mRetVal.r

        If sIsLabPack.ToUpper = "Y" Then Return New cRetval(eRetval.Valid, "Unit " & Unit & " is a Lab Pack.")
        Return New cRetval(eRetval.Invalid, "Unit " & Unit & " is not a Lab Pack.")
    End Function

    ''' <summary>
    ''' Maps the number of distinct state rows to an enum: 0 rows gives ContainsNoTrackedItem, 1 row
    ''' gives Quantified or UnQuantified, and 2 or more give ContainsBothQuantifiedAndUnquantified.
    ''' The cRetval is Valid whenever the query ran, so callers read the answer from
    ''' QuantifiedStatus.
    ''' </summary>
    Public Shared Function Unit_WhatIsQuantifiedStatusOfWasteInUnit(ByVal UnitID As String, ByRef QuantifiedStatus As HelperObjects.Enums.eUnitWasteQuantifiedStatus) As cRetval
        Dim errMsg As String = ""
        Dim dtQuan As List(Of dblDistinct) = Nothing
        If Not IMECdb.ExecuteQuery(Query.StorageUnit_SelectDistinctQuantifiedStatus(UnitID, cSysParams.HZ_PercentageUOM), dtQuan, "U") Then
            QuantifiedStatus = HelperObjects.Enums.eUnitWasteQuantifiedStatus.Error
            errMsg = String.Format(My.Resources.ResourcesNew.ERROR_Failed_to_Check_if_Unit_Contains_Quantified_or_Unquantified_Waste, UnitID)
            Return New cRetval(eRetval.Error, errMsg)
        End If
        If dtQuan Is Nothing OrElse dtQuan.Count = 0 Then
            QuantifiedStatus = HelperObjects.Enums.eUnitWasteQuantifiedStatus.ContainsNoTrackedItem
        ElseIf dtQuan.Count = 1 Then
            ' The state is trimmed before comparing, and any single state other than "Quantified"
            ' counts as UnQuantified.
            If dtQuan(0).State.ToString.Trim = "Quantified" Then
                QuantifiedStatus = HelperObjects.Enums.eUnitWasteQuantifiedStatus.Quantified
            Else
                QuantifiedStatus = HelperObjects.Enums.eUnitWasteQuantifiedStatus.UnQuantified
            End If
        Else
            QuantifiedStatus = HelperObjects.Enums.eUnitWasteQuantifiedStatus.ContainsBothQuantifiedAndUnquantified
        End If
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Checks if a Unit contains at least one Quantified Waste 
    ''' </summary>
    ''' <param name="Unit">Unit ID</param>
    ''' <returns>True if IsQuantified, False if Unquantified</returns>
    Public Shared Function ContainsQuantified(ByVal Unit As String) As cRetval
        Dim dtQuan As List(Of dblDistinct) = Nothing
        If Not IMECdb.ExecuteQuery(Query.StorageUnit_SelectDistinctQuantifiedStatus(Unit, cSysParams.HZ_PercentageUOM), dtQuan, "U") Then
            Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_Failed_to_Check_for_Quantified_and_Unquantified_Waste)
        End If

        ' Unlike IsQuantifiedStatus, Valid only when every item is quantified: a single
        ' "Quantified" row. Empty, all-unquantified and mixed units are all Invalid, each with its
        ' own message.
        If dtQuan.Count = 0 Then
            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.INFO_Unit_Does_not_Contain_Unquantified_Waste_it_is_Empty, Unit.Trim))
        ElseIf dtQuan.Count = 1 Then
            If dtQuan(0).State = "Quantified" Then
                Return New cRetval(eRetval.Valid, String.Format(My.Resources.ResourcesNew.INFO_Unit_Contains_Quantified_Waste, Unit.Trim))
            Else
                Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.INFO_Unit_Only_Contains_Unquantified_Waste, Unit.Trim))
            End If
        Else
            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.INFO_Unit_Contains_both_Quantified_and_Unquantified_Waste, Unit.Trim))
        End If
    End Function

    ''' <summary>
    ''' Sums the Quantity of all Quantified Waste Items in the Unit, after having converted them to the quantifying UOM.
    ''' </summary>
    ''' <param name="Unit">String containing the incoming name of the Unit.</param>
    ''' <param name="ToUOM">Contains the Quantifying UOM.</param>
    ''' <param name="TotalQty">Contains the Total Quantity of Quantified Waste Contained in the Unit.</param>
    ''' <returns>True if successful.</returns>
    ''' <remarks>The Percentage %UOM (uom_perc) is not summed.</remarks>
    Public Shared Function SumQuantified(ByVal Unit As String, ByVal ToUOM As String, ByRef TotalQty As Decimal) As cRetval
        ' Loads the quantified items, leaving out components and the percentage UOM, then lets
        ' cUOM.SumTable convert each HZ_Qty from its HZ_OriginalUOM into ToUOM and add them into
        ' TotalQty.
        Dim dtQuan As New List(Of HelperObjects.TrackingIDXrefWasteMaster)

        If Not IMECdb.ExecuteQuery(Query.TrackedItem_SelectQuantifiedExceptComponents(Unit, cSysParams.HZ_PercentageUOM, eTrackingID.HZP_TrackingID), dtQuan, "U") Then
            Return New cRetval(eRetval.Error, "Could not sum Quantified items in Unit " & Unit & ".")
        End If
        mRetVal.r = cUOM.SumTable(dtQuan, "HZ_Qty", "HZ_OriginalUOM", ToUOM, TotalQty, Nothing, False)
        ' A SumTable failure keeps its own message, prefixed with the unit context.
        If Not mRetVal.r.IsValid Then Return mRetVal.r.PrefixWith("Could not sum Quantified items in Unit " & Unit & ".")

        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function SumUnquantified(ByVal Unit As String, ByRef Qty As Decimal) As cRetval
        Dim o As Object = Nothing

        ' This query receives cUOM.PercentUOM, while the quantified queries receive
        ' cSysParams.HZ_PercentageUOM. CDec turns a Nothing result into 0.
        If Not IMECdb.ExecuteScalar(Of String)(Query.TrackedItem_SumUnquantifiedQty(Unit, cUOM.PercentUOM, eTrackingID.HZP_TrackingID), o, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Could_not_sum_Unquantified_Items_in_Unit, Unit))
        End If
        Qty = CDec(o)
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function IsCleanIfCleaningNeeded(ByVal Unit As String) As cRetval
        ' Reads both flags in one GetRow query instead of two GetStringField calls.
        Dim fl As New UnitFieldList
        fl.AddRange({eHZT_Storage_Units.HZ_Clean, eHZT_Storage_Units.HZ_CleaningNeeded})
        Dim Unit_DB As New HZP_Storage_Units

        mRetVal.r = GetRow(Unit, Unit_DB, fl)
        If Not mRetVal.r.IsValid Then Return mRetVal.r.PrefixWith(My.Resources.ResourcesNew.ERROR_Could_not_Determine_Whether_Cleaning_of_Unit_is_Needed)

        ' If the Unit gets cleaned between uses and is currently not clean then return invalid
        If Unit_DB.HZ_CleaningNeeded = "Y" AndAlso Unit_DB.HZ_Clean <> "Y" Then
            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Unit_Required_Cleaning_Between_uses_but_is_Currently_Dirty, Unit))
        End If

        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function AllWasteInUnitCanBeConvertedIntoSpecifiedUOM(ByVal UnitID As String, ByVal NewUOM As String) As cRetval
        Dim errMsg As String = ""
        Dim o As Object = Nothing
        Dim UOM_OfFirstWasteToBeConverted As String = ""

        ' Get the UOM of the first waste item in the Unit that cannot be converted into
        ' the indicated UOM
        sSQL = String.Format("SELECT wm.HZ_UOM FROM HZP_TrackingID ti JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste WHERE UPPER(ti.HZ_Unit) = '{0}' AND ti.HZ_Qty > 0 AND UPPER(wm.HZ_UOM) <> '{1}' AND UPPER(wm.HZ_UOM) NOT IN (SELECT UPPER(uom.HZ_UOM) FROM HZT_UOM uom WHERE UPPER(uom.HZ_ToUOM) = '{1}') ", UnitID.ToUpper.Trim.Replace("'", "''"), NewUOM.ToUpper.Trim.Replace("'", "''"))
        If Not IMECdb.ExecuteScalar(Of String)(sSQL, o, "U") Then
            errMsg = String.Format("Error checking if all the Waste Items in the Unit ({0}) can be converted into the UOM ({1}).", UnitID.ToUpper.Trim, NewUOM.ToUpper.Trim)
            Return New cRetval(eRetval.Error, errMsg)
        End If

        ' even if one waste item cannot be converted into the indicated UOM, fail
        If o IsNot Nothing Then
            UOM_OfFirstWasteToBeConverted = o.ToString.Trim
            errMsg = String.Format("Not all the Waste Items in the Unit ({1}) can be converted into the UOM ({2}).{0}{0}The UOM of the first Waste Item that cannot be converted is ({3}).", vbCrLf, UnitID.ToUpper.Trim, NewUOM, UOM_OfFirstWasteToBeConverted)
            Return New cRetval(eRetval.Invalid, errMsg)
        End If

        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Sums quantities already in NewUOM as they are, plus the others multiplied by HZ_ConvFactor.
    ''' Items with no conversion row drop out of the inner join and are silently left out of the
    ''' total.
    ''' </summary>
    Public Shared Function SumTheWasteInUnitInSpecifiedUOM(ByVal UnitID As String, ByVal NewUOM As String, ByRef SumOfWasteInUnitInNewUOM As Decimal) As cRetval
        Dim errMsg As String = ""
        Dim o As Object = Nothing

        ' Reset to 0 first, so the Error path hands back 0 and not a stale value.
        SumOfWasteInUnitInNewUOM = New Decimal

        ' Example: 10 LB with factor 0.4536 to KG plus 5 KG gives 4.536 + 5 = 9.536. COALESCE
        ' makes a unit with no positive-quantity items total 0.
        sSQL = String.Format("WITH dtSumConverted(SumQtyConvertedIntoQuantifyingUOM) AS ( SELECT COALESCE(SUM(ti.HZ_Qty * uom.HZ_ConvFactor), 0) AS ConvertedQty FROM HZP_TrackingID ti JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste JOIN HZT_UOM uom ON UPPER(uom.HZ_UOM) = UPPER(wm.HZ_UOM) AND UPPER(uom.HZ_ToUOM) = '{0}' WHERE UPPER(ti.HZ_Unit) = '{1}' AND ti.HZ_Qty > 0 AND UPPER(wm.HZ_UOM) <> '{0}' ), dtSumNotConverted(SumQtyAlreadyInQuantifyingUOM) AS ( SELECT COALESCE(SUM(ti.HZ_Qty), 0) AS ConvertedQty FROM HZP_TrackingID ti JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste WHERE UPPER(ti.HZ_Unit) = '{1}' AND ti.HZ_Qty > 0 AND UPPER(wm.HZ_UOM) = '{0}' ) SELECT  COALESCE(SumQtyConvertedIntoQuantifyingUOM + SumQtyAlreadyInQuantifyingUOM, 0) AS TotalQtyInQuantifyingUOM   FROM  dtSumConverted, dtSumNotConverted", NewUOM.ToUpper.Trim.Replace("'", "''"), UnitID.ToUpper.Trim.Replace("'", "''"))
        If Not IMECdb.ExecuteScalar(Of String)(sSQL, o, "U") Then
            errMsg = String.Format("Error summing the weight/volume of the Waste Items in the Unit ({0}) in the UOM ({1}).", UnitID.ToUpper.Trim, NewUOM.ToUpper.Trim)
            Return New cRetval(eRetval.Error, errMsg)
        End If

        If o IsNot Nothing Then SumOfWasteInUnitInNewUOM = CDec(o)

        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function CountTrackedItemsInUnit(ByVal UnitID As String, ByRef Count As Integer) As cRetval
        Dim o As Object = Nothing

        ' Count is 0 on the Error path as well.
        Count = 0

        ' COUNT returns a row even for an unknown unit, giving 0. The unit is matched
        ' case-insensitively, but unlike the UOM methods the ID is not trimmed, so trailing spaces
        ' must match.
        If Not IMECdb.ExecuteScalar(Of String)(String.Format("SELECT COUNT(HZ_TrackingID) FROM HZP_TrackingID WHERE UPPER(HZ_Unit) = '{0}'", UnitID.ToUpper.Replace("'", "''")), o, "U") Then
            Return New cRetval(eRetval.Error, String.Format("Error counting the number of Tracked Items in the Unit ({0}).", UnitID.ToUpper))
        End If

        If o IsNot Nothing Then Count = CInt(o)

        Return New cRetval(eRetval.Valid)
    End Function

End Class
