' Value-type record describing a range of pre-printed tracking IDs, bounded by FromTrackingID and
' ToTrackingID, with quantity, unit, order, reference, product, placement, waste code, storage
' unit and lot fields.
Namespace UserDefinedTypes
Public Structure UDT_HZT_PrePrinted
    Public FromTrackingID As String
    Public ToTrackingID As String
    Public decQty As Decimal
    Public sUOM As String
    Public sOrder As String
    Public sProjectRefNo As String
    Public sSampleRefNo As String
    Public sProdCode As String
    Public sSite As String
    Public sZone As String
    Public sLocation As String
    Public sWasteCode As String
    Public sStorageUnit As String
    Public sLot As String
End Structure
End Namespace
