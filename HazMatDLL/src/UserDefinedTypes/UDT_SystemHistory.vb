' Value-type record for one history entry: an activity code, tracking ID, source and target
' objects with their quantities, storage unit and timestamp.
Namespace UserDefinedTypes
Public Structure UDT_SystemHistory
    Public ActivityCode As String    'WH, WU, LQ, LI, TF, RR
    Public TrackingID As String
    Public SourceObject As String
    Public TargetObject As String
    Public SourceQty As Decimal
    Public TargetQty As Decimal
    Public InStorageUnit As String
    Public AuditDateTimeStamp As DateTime
End Structure
End Namespace
