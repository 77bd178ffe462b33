Imports HazMat.DataStore.Abstractions

''' <summary>
''' The extension record of a tracked item (an exit sign's licence, manufacturer and nuclide) and
''' the activity of its source.
''' </summary>
Public Class cTrackingID_Extension

    Private Const DaysPerYear As Double = 365.25

    ''' <summary>
    ''' The activity left today of a source that had InitialActivity when it was made, decayed by
    ''' the nuclide's half-life (in years): A = A0 x 2^(-t / half-life). With no manufacture date
    ''' or no half-life the initial activity is kept.
    ''' </summary>
    Public Shared Function CalculateSignActivity(ByRef Activity As Decimal, InitialActivity As Decimal?, DateManufactured As Date?, Nuclide As HZT_Nuclide_List) As cRetval
        If InitialActivity Is Nothing Then Return New cRetval(eRetval.Invalid, "The initial activity of the source has not been entered.")
        If Nuclide Is Nothing Then Return New cRetval(eRetval.Invalid, "No nuclide has been selected.")
        Activity = InitialActivity.Value
        If DateManufactured Is Nothing OrElse Nuclide.HZ_HalfLife Is Nothing OrElse Nuclide.HZ_HalfLife.Value <= 0 Then Return New cRetval(eRetval.Valid)
        Dim Years As Double = Math.Max(0, (Date.Today - DateManufactured.Value.Date).TotalDays / DaysPerYear)
        Activity = CDec(CDbl(InitialActivity.Value) * Math.Pow(2, -Years / Nuclide.HZ_HalfLife.Value))
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Updates the tracked item's extension record, or adds it when it has none.
    ''' </summary>
    Public Shared Async Function InsertOrUpdateAsync(TrackingID As String, Type As String, Manufacturer As String, ManufactureDate As Date?, Serial As String, Model As String, License As String, ManufacturerQty As Decimal?, Description As String, Nuclide As String) As Task(Of cRetval)
        Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
        Dim existing = Await storeManager.TrackingID_ExtensionStore.GetTrackingID(TrackingID)
        Dim ok As Boolean
        If existing.Any() Then
            ok = Await SQLs.Update.TrackingID_Extension_Update(TrackingID, Type, Manufacturer, ManufactureDate.GetValueOrDefault(), Serial, Model, License, ManufacturerQty.GetValueOrDefault(), Description, Nuclide)
        Else
            ok = Await SQLs.Insert.TrackingID_Extension_Insert(TrackingID, Type, Manufacturer, ManufactureDate.GetValueOrDefault(), Serial, Model, License, ManufacturerQty.GetValueOrDefault(), Description, Nuclide)
        End If
        If Not ok Then Return New cRetval(eRetval.Error, String.Format("The extension record of Tracked Item {0} could not be saved.", TrackingID))
        Return New cRetval(eRetval.Valid)
    End Function

End Class
