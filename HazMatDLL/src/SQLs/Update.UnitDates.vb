Imports SQLite
Imports HazMatDLL.Utils
Imports System.Linq
Imports HazMat.DataObjects
Imports HazMatDLL.Constants
Imports HazMat.Utils
Imports HazMat.DataStore.Abstractions
Imports Xamarin.Forms
Namespace SQLs
Partial Public Module Update
#Region "Update"

    ''' <summary>
    ''' [Storage Units]
    ''' Sets OriginalDate to Date Time provided.</summary>
    Public Async Function StorageUnit_SetOriginalDate(ByVal Unit As String, ByVal DateTime As DateTime) As Task(Of Boolean)


        ' Every matching tracking record gets this same converted UTC value.
        DateTime = cTimeZone.ConvertToUTC(DateTime)
        Dim rec As New List(Of HZP_TrackingID)


        Dim SM As IStoreManager = DependencyService.Get(Of IStoreManager)()

        rec = Await SM.TrackingidStore.GetTrackingidsForStorageUnit(Unit, True)

        'fill the record with our Date of value
        For i As Integer = 0 To rec.Count - 1
            rec(i).HZ_OriginalDate = DateTime
            Dim bOK As Boolean = Await SM.TrackingidStore.UpdateAsync(rec(i))
        Next

        ' The result is True whether or not any record was found or updated.
        Return True

    End Function


    ''' <summary>
    ''' [Storage Units]
    ''' Finds record.
    ''' Set the DateTimeCompliance to the Date Time provided if the current HZ_DateTimeCompliance is null or older.
    ''' </summary>
    Public Async Function StorageUnit_SetDateTimeTimeComplianceIfNewDateIsOlder(ByVal UnitID As String, ByVal ComplianceDate As DateTime, ByVal AllowedToSetIfSetAlready As Boolean) As Task(Of Boolean)

        ComplianceDate = cTimeZone.ConvertToUTC(ComplianceDate)
        Dim rec As New List(Of HZP_Storage_Units)

        Dim SM As IStoreManager = DependencyService.Get(Of IStoreManager)()

        rec = Await SM.StorageUnitStore.GetStorageUnitsByUnit(False, UnitID, False)

        For i As Integer = 0 To rec.Count - 1
            ' An existing compliance date is never replaced unless AllowedToSetIfSetAlready is
            ' True; rows with no date are always eligible.
            If rec(i).HZ_DateTimeCompliance.HasValue = True AndAlso AllowedToSetIfSetAlready = False Then Continue For
            ' Only a strictly later date replaces a stored one, so an equal or earlier date leaves
            ' the row unchanged.
            If rec(i).HZ_DateTimeCompliance.HasValue = True AndAlso DateTime.Compare(ComplianceDate, rec(i).HZ_DateTimeCompliance.Value) <> 1 Then Continue For

            rec(i).HZ_DateTimeCompliance = ComplianceDate
            Dim bOK As Boolean = Await SM.StorageUnitStore.UpdateAsync(rec(i))
        Next
        Return True
    End Function


    ''' <summary>
    '''[Storage Units]
    ''' Set DateTimeCompliance to Date Time UTC Now (if value provided is empty).
    ''' </summary>
    Public Async Function StorageUnit_SetDateTimeCompliance(ByVal Unit As String, ByVal ComplianceDate As DateTime?, ByVal AllowedToSetIfSetAlready As Boolean) As Task(Of Boolean)


        ' DateTime.UtcNow is already UTC, so only a caller-supplied date goes through the
        ' conversion.
        If ComplianceDate.HasValue = True Then ComplianceDate = cTimeZone.ConvertToUTC(ComplianceDate.Value) Else ComplianceDate = New DateTime?(DateTime.UtcNow)
        Dim rec As New List(Of HZP_Storage_Units)

        Dim SM As IStoreManager = DependencyService.Get(Of IStoreManager)()

        rec = Await SM.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)

        For i As Integer = 0 To rec.Count - 1
            If rec(i).HZ_DateTimeCompliance.HasValue = True AndAlso AllowedToSetIfSetAlready = False Then Continue For
            rec(i).HZ_DateTimeCompliance = ComplianceDate
            Dim bOK As Boolean = Await SM.StorageUnitStore.UpdateAsync(rec(i))
        Next
        Return True
    End Function

    ''' <summary>
    '''[Storage Units]
    ''' Set DateTimeOldest to Date Time UTC Now. Used to make unit row the most recent item when listing the units.
    ''' </summary>
    Public Async Function StorageUnit_SetDateTimeOldestToNow(ByVal Unit As String) As Task(Of Boolean)
        Dim rec As New List(Of HZP_Storage_Units)

        Dim SM As IStoreManager = DependencyService.Get(Of IStoreManager)()

        rec = Await SM.StorageUnitStore.GetStorageUnitsByUnit(False, Unit, False)

        For i As Integer = 0 To rec.Count - 1
            ' UtcNow is read once per row, so rows of one unit can differ by a few ticks.
            rec(i).HZ_DateTimeOldest = DateTime.UtcNow
            Dim bOK As Boolean = Await SM.StorageUnitStore.UpdateAsync(rec(i))
        Next
        Return True

    End Function
#End Region

#Region "Insert"
    ''' <summary>
    '''[Storage_Unit_Waste_Category_XRef]
    ''' Creates a new record if (UnitID/WasteCategoryID) combo does not already exist.
    ''' If WasteCategoryDesc is provided, it is logged in case of Error.
    ''' Careful with this one - it is normally used by the UI only when connected to internet (can sync data later).
    ''' </summary>
    Public Async Function CreateUnitWasteCategoryXRef_IfDoesntExist(ByVal UnitID As String, ByVal WasteCategoryID As String, Optional ByVal WasteCategoryDesc As String = "") As Task(Of cRetval)
        Dim errMsg As String = ""
        Dim recs As New List(Of HZP_Storage_Unit_Waste_Category_XRef)

        Try

            Dim SM As IStoreManager = DependencyService.Get(Of IStoreManager)()

            recs = Await SM.Storage_Unit_Waste_Category_XRefStore.GetWasteCategoriesByUnitByCategoryID(UnitID, WasteCategoryID)
            ' A link that already exists makes this a no-op that still returns Valid.
            If recs.Count = 0 Then


                ' Unit and category are stored upper-cased, and an empty value is stored as
                ' Nothing.
                Dim d As New HZP_Storage_Unit_Waste_Category_XRef With {
                    .HZ_Unit = If(String.IsNullOrEmpty(UnitID), Nothing, UnitID.ToUpper),
                    .HZ_Category = If(String.IsNullOrEmpty(WasteCategoryID), Nothing, WasteCategoryID.ToUpper)
                }
                ' After this await the method may continue off the calling context, so nothing
                ' below may touch the UI.
                If Await SM.Storage_Unit_Waste_Category_XRefStore.InsertAsync(d).ConfigureAwait(False) = False Then
                    errMsg = String.Format("[SQLs.CreateUnitWasteCategoryXRef_IfDoesntExist()] - Error creating an XRef between the Unit [{0}] and the Waste Category [{1} ({2})].", UnitID, WasteCategoryDesc, WasteCategoryID)
                    Return New cRetval(eRetval.Error, errMsg)
                End If
            End If

            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            errMsg = "Exception in [SQLs.CreateUnitWasteCategoryXRef_IfDoesntExist()]. Ex = " & ex.Message
            Return New cRetval(eRetval.Error, errMsg)
        Finally
            If Not recs Is Nothing Then recs.Clear() : recs = Nothing
        End Try



    End Function

#End Region

End Module
End Namespace
