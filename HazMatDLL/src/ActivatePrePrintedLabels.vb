''' <summary>
''' Declares two mutable property bags with no methods: setting a property stores the value and
''' reading it returns that value, with no conversion, subtraction or validation. Nullable Decimal,
''' Int32 and DateTime members start as Nothing, which differs from zero, while Boolean members
''' start as False and String members start as Nothing.
''' </summary>
Public Class DeductTareWeightFromWasteQty
    Property StorageUnitTareQty As Decimal?
    Property StorageUnitTareUOM As String
    Property QuantityInTransUOM As Decimal?
    ''' <summary>
    ''' Stored on its own; nothing keeps it equal to QuantityInTransUOM minus StorageUnitTareQty, so
    ''' callers must set it consistently.
    ''' </summary>
    Property QuantityMinusTareInTransUOM As Decimal?
    Property TransUOM As String
    Property WeightIsOK As Boolean
    Property DisplayMsgBoxes As Boolean
End Class

Public Class GenerateCreateWaste
    Property gsParamStorageUnit As String
    Property gbParamFLAGAutoCreateStorageUnit As Boolean
    Property gsParamFLAGInternalExternalLabel As String
    ''' <summary>
    ''' Nothing here means unset, which is distinct from a count of 0.
    ''' </summary>
    Property giParamNoOfLabels As Int32?
    Property gsParamLabelFormatName As String
    Property gbParamIsLabSmall As Boolean
    Property gsParamPreAssignedTrackingID As String
    Property gbParamInspection As Boolean
    Property gbParamOfferToReprint As Boolean
    Property gbParamPromptForWasteDate As Boolean
    Property gbParamSetSampleNoForTrackedItem As Boolean
    Property gsParamMOVE_TO_ZONE As String
    Property gbParamSetTrackingIDDateReceived As Boolean
    Property gbPARAMPerformWasteSpecificCompatibilityCheck As Boolean
    Property gsProductCode As String
    Property gsWasteCode As String
    Property gsProjectRef As String
    Property gsManuOrderNo As String
    Property gsLotNo As String
    Property gsSampleRef As String
    Property gsStorageUnit As String
    Property gsStorageLocation As String
    Property gsSite As String
    Property gsWasteZone As String
    Property gsStorageUnitType As String
    Property gbNoLabel As Boolean
    Property gsPrinterToUse As String
    ''' <summary>
    ''' Both quantities are independent nullable values; nothing ties them to gsUOM or rejects
    ''' negatives.
    ''' </summary>
    Property gdecWasteQuantity As Decimal?
    Property gdecWasteQuantityAlreadyInBin As Decimal?
    Property gsUOM As String
    Property gbCalledFrom_ActivatePrePrintedLabels_Applet As Boolean
    Property TrackingIDUsed As String
    Property UnitIDUsed As String
    Property gbIsComplianceZone As Boolean
    Property gdComplianceDate As DateTime?
    Property ZoneToMoveTo As String
End Class
