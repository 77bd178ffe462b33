''' <summary>
''' Bundles the settings and current values for creating a waste load into one settable object. It
''' holds prompt flags, preset parameter values, printing and label options and behaviour switches,
''' then a second group of working values, plus a client message text and type. It has no logic,
''' since every member is a plain auto-property. Unset members stay Nothing for strings, False for
''' Booleans and Nothing for the nullable Decimal and Integer.
''' </summary>
Public Class CreateWasteLoadParameters
    Public Property gbParamPromptForSampleRef As Boolean
    Public Property gbParamPromptForProjectRef As Boolean

    Public Property gbParamPromptForWasteCode As Boolean
    Public Property gbParamPromptForManuOrder As Boolean
    Public Property gbParamPromptForLot As Boolean
    Public Property gsParamProdCode As String
    Public Property gsParamWasteCode As String

    Public Property gsParamProjectRef As String
    Public Property gsParamManuOrderNo As String
    Public Property gsParamLot As String
    Public Property gsParamStorageUnit As String

    Public Property gsParamStorageLocation As String
    Public Property gsParamSite As String
    Public Property gsParamWasteZone As String

    ''' <summary>
    ''' The waste quantity is held twice, as text and as a nullable Decimal, and nothing here keeps
    ''' the two in step. Code that sets one must also set the other if both are read.
    ''' </summary>
    Public Property gsParamWasteQty As String
    Public Property gdecParamWasteQty As Decimal?
    Public Property gsParamUOM As String
    Public Property gbParamFLAGAutoCreateStorageUnit As Boolean
    Public Property gsParamStorageUnitType As String

    ''' <summary>
    ''' Typed String despite its gb prefix, so this holds text rather than True or False.
    ''' </summary>
    Public Property gbParamStorageUnitTypeConfirm As String
    Public Property gsParamPrinterName As String
    Public Property gsParamFLAGInternalExternalLabel As String
    ''' <summary>
    ''' Nullable, so Nothing means no label count was given, which is distinct from zero.
    ''' </summary>
    Public Property giParamNoOfLabels As Integer?
    Public Property gsParamLabelFormatName As String

    Public Property gbParamIsLabSmall As Boolean
    Public Property gsParamSampleRef As String
    Public Property gsParamPreAssignedTrackingID As String
    Public Property gbParamActivatingUnquantified As Boolean
    Public Property gbParamUseScales As Boolean
    Public Property gbParamInspection As Boolean
    Public Property gbHideScalesButton As Boolean
    Public Property gbParamPrinterMayNotBeChanged As Boolean
    Public Property gbParamWasteQtyMayNotBeChanged As Boolean

    Public Property gbParamWasteUOMMayNotBeChanged As Boolean
    Public Property gbParamOfferToReprint As Boolean
    Public Property gbParamPromptForWasteDate As Boolean
    Public Property gbParamSetSampleNoForTrackedItem As Boolean
    Public Property gsParamMOVE_TO_ZONE As String
    Public Property gsParamTO_ZONE_TERM As String
    Public Property gbParamSetTrackingIDDateReceived As Boolean
    Public Property gbPARAMPerformWasteSpecificCompatibilityCheck As Boolean
    Public Property gbPARAMAllPrintersForSite As Boolean
    Public Property gbPARAMSetUnitsTopHazardAndLastWaste As Boolean
    Public Property gbPARAMShowWasteCodeB4Desc As Boolean
    Public Property gbPARAMLimitToInHouseWaste As Boolean

    ''' <summary>
    ''' These members lack Param in their names and repeat the subjects of the gsParam group above.
    ''' The two sets sit side by side, and this class never copies values from one to the other.
    ''' </summary>
    Public Property gsProductCode As String
    Public Property gsWasteCode As String
    Public Property gsProjectRef As String
    Public Property gsManuOrderNo As String
    Public Property gsLotNo As String
    Public Property gsSampleRef As String
    Public Property gsStorageUnit As String
    Public Property gsStorageLocation As String
    Public Property gsSite As String
    Public Property gsWasteZone As String
    Public Property gsDefaultPrinter As String
    Public Property gsStorageUnitType As String
    ''' <summary>
    ''' A message text and a nullable message type code travel in the same object as the settings.
    ''' </summary>
    Public Property sClientMessageText As String
    Public Property iClientMessageType As Integer?

End Class
