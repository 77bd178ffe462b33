' Shared async helpers that change stored storage-unit data and report each outcome as a cRetval,
' Valid on success and Error with a message otherwise. The simple setters pass their arguments to
' a SQLs.Update call and translate its Boolean result. The compliance-date method reads the oldest
' compliance date of two units and their tracked items with a raw query, then writes that date
' onto every row of the first unit through storeManager. The reset method runs its emptiness and
' cleaning checks in order through the shared mRetVal holder, then clears the unit's date and
' compliance fields only if both checks pass.
Option Strict On

Imports HazMat.DataObjects

Imports System.Diagnostics.CodeAnalysis
Imports HazMat.Utils

Partial Public Class cUnit

#Region "StorageUnit DB Methods"
    Public Shared Async Function SetOriginalDateAsync(ByVal Unit As String, ByVal newDatetime? As Date) As Task(Of cRetval)

        Dim Success As Boolean = True
        ' A missing date goes to the single-argument overload instead of a date value.
        If newDatetime IsNot Nothing Then
            Success = Await SQLs.Update.StorageUnit_SetOriginalDate(Unit, newDatetime.Value)
        Else
            Success = Await SQLs.Update.StorageUnit_SetOriginalDate(Unit)
        End If

        If Not Success Then
            Return New cRetval(eRetval.Error, $"Error setting Original Date of Storage Unit {Unit}: cUnit\SetOriginalDate")
        End If
        Return New cRetval(eRetval.Valid)
    End Function
#End Region
    Public Shared Async Function SetWasteCodeForAllItems(ByVal Unit As String, ByVal WasteCode As String) As Task(Of cRetval)

        Dim Success As Boolean = Await SQLs.Update.StorageUnit_SetWasteCode(Unit, WasteCode)
        If Not Success Then
            Return New cRetval(eRetval.Error, $"Error setting Waste Code for items in Storage Unit {Unit}: cUnit\SetWasteCodeForAllItems")
        Else
            Return New cRetval(eRetval.Valid)
        End If

    End Function
    Public Shared Async Function SetStringField(ByVal Unit As String, ByVal Field As eHZT_Storage_Units, ByVal Value As String) As Task(Of cRetval)

        ' The enum member's name is passed as the column name, so enum names must match the column
        ' names.
        Dim Success As Boolean = Await SQLs.Update.StorageUnit_SetStringField(Unit, Field.ToString, Value)
        If Not Success Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Setting_1_for_Storage_Unit_2_to_3, Field, Unit, Value) & ": cUnit\SetStringField")
        Else
            Return New cRetval(eRetval.Valid)
        End If

    End Function
    Public Shared Async Function SetUnitsComplianceDateToOldestComplianceDateBetweenTwoUnitsIncludingTrackedItems(ByVal UnitIDOfUnitToSet As String, ByVal UnitIDOfUnitToCompareTo As String) As Task(Of cRetval)

        Dim sReturn As String = ""
        Dim Units As New List(Of HZP_Storage_Units)
        Dim MinComplianceDate As Date
        Try
            Dim Complianceval As Object = ""

            ' Both inner selects filter on either unit, and MIN skips NULLs. Example: a unit
            ' minimum of 1700000000 and a tracking minimum of 1690000000 give 1690000000,
            ' formatted as UTC text from Unix seconds. Single quotes in the IDs are doubled so
            ' they stay inside the string literals.
            sSQL = String.Format("SELECT datetime(MIN(HZ_DateTimeCompliance), 'unixepoch') AS HZ_DateTimeCompliance FROM ( SELECT MIN(HZ_DateTimeCompliance) AS HZ_DateTimeCompliance FROM HZP_Storage_Units WHERE (HZ_Unit = '{0}' or HZ_Unit = '{1}') UNION SELECT MIN(HZ_DateTimeCompliance) AS HZ_DateTimeCompliance FROM HZP_TrackingID WHERE (HZ_Unit = '{0}' or HZ_Unit = '{1}') ) ComplianceDates ",
                                 Replace(UnitIDOfUnitToSet, "'", "''"), Replace(UnitIDOfUnitToCompareTo, "'", "''"))

            If Not IMECdb.ExecuteScalar(Of String)(sSQL, Complianceval, "U") Then
                sReturn = "(1) " & My.Resources.ResourcesNew.ERROR_Setting_Units_Compliance_Date_to_Oldest_Compliance_Date_Between_two_Units &
                           " [cUnit.SetUnitsComplianceDateToOldestComplianceDateBetweenTwoUnitsIncludingTrackedItems()]"
                Return New cRetval(eRetval.Error, sReturn)
            End If

            ' No compliance date in either table leaves the unit untouched and still counts as
            ' success.
            If Complianceval Is Nothing OrElse Complianceval Is String.Empty Then
                Return New cRetval(eRetval.Valid)
            End If
            MinComplianceDate = CDate(Complianceval)
            ' The query's text is UTC, but CDate produces an unspecified kind, so the kind is set
            ' explicitly.
            MinComplianceDate = DateTime.SpecifyKind(MinComplianceDate, DateTimeKind.Utc)
            ' Only rows of UnitIDOfUnitToSet are changed; the compared unit only contributes its
            ' dates. Each row is saved separately.
            Units = DirectCast(Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, UnitIDOfUnitToSet, False), List(Of HZP_Storage_Units))
            For i As Integer = 0 To Units.Count - 1
                Units(i).HZ_DateTimeCompliance = MinComplianceDate
                Await storeManager.StorageUnitStore.UpdateAsync(Units(i))
            Next

            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            sReturn = "Exception within [cUnit.SetUnitsComplianceDateToOldestComplianceDateBetweenTwoUnitsIncludingTrackedItems()]. Ex = " & ex.Message
            Return New cRetval(eRetval.Error, sReturn)
        End Try
    End Function
    Public Shared Async Function ResetUnitIfEmpty(ByVal UnitID As String _
                                                  , Optional ByVal ReturnInvalid_If_UnitNotEmpty As Boolean = True _
                                                  , Optional ByVal ReturnInvalid_If_UnitNotCleanAndCleaningNeeded As Boolean = True) As Task(Of cRetval)

        Dim sReturn As String = ""
        Dim Units As List(Of HZP_Storage_Units)
        ' A check error ends the method with its message prefixed; emptiness is tested before
        ' cleaning.
        mRetVal.RetVal = cUnit.IsEmpty(UnitID)
        If mRetVal.RetVal.IsError Then
            mRetVal.RetVal.PrefixWith(My.Resources.ResourcesNew.ERROR_Did_not_Reset_the_Unit)
            Return mRetVal.RetVal
        End If
        ' When the unit is not empty, the flag picks between reporting Invalid and silently
        ' succeeding without a reset.
        If Not mRetVal.RetVal.IsValid Then
            If ReturnInvalid_If_UnitNotEmpty Then
                sReturn = String.Format(My.Resources.ResourcesNew.ERROR_Did_not_Reset_the_Unit_as_Unit_is_not_Empty, UnitID)
                Return New cRetval(eRetval.Invalid, sReturn)
            End If
            Return New cRetval(eRetval.Valid)
        End If
        mRetVal.RetVal = cUnit.IsCleanIfCleaningNeeded(UnitID)
        If mRetVal.RetVal.IsError Then
            mRetVal.RetVal.PrefixWith(My.Resources.ResourcesNew.ERROR_Did_not_Reset_the_Unit)
            Return mRetVal.RetVal
        End If
        If Not mRetVal.RetVal.IsValid Then
            If ReturnInvalid_If_UnitNotCleanAndCleaningNeeded Then
                ' The check's own result is returned with this prefix, so its status and message
                ' pass through.
                sReturn = String.Format(My.Resources.ResourcesNew.ERROR_Did_not_Reset_the_Unit, UnitID)
                Return mRetVal.RetVal.PrefixWith(sReturn)
            End If
            Return New cRetval(eRetval.Valid)
        End If

        ' Reaching here means the unit is empty and needs no further cleaning. The five date and
        ' compliance fields are cleared on every row and each row is saved.
        Units = DirectCast(Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, UnitID, False), List(Of HZP_Storage_Units))
        For i As Integer = 0 To Units.Count - 1
            Units(i).HZ_DateTimeOldest = Nothing
            Units(i).HZ_DateTimeActive = Nothing
            Units(i).HZ_DateTimeMax = Nothing
            Units(i).HZ_DateTimeCompliance = Nothing
            Units(i).HZ_ComplianceDays = Nothing
            Await storeManager.StorageUnitStore.UpdateAsync(Units(i))
        Next
        Return New cRetval(eRetval.Valid)
    End Function
End Class
