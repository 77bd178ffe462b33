' Enumerations whose member names identify storage-unit, storage-unit-history and tracking-ID
' tables.
Namespace SQLs
Public Enum eStorageUnits As Integer
    HZP_Storage_Units
    HZP_Storage_Unit_History
End Enum

Public Enum eTrackingID As Integer
    HZP_TrackingID
End Enum


End Namespace
