' Value-type record describing one storage unit: identity, site, zone, location, type, tare,
' cleaning state, top hazard and last waste.
Namespace UserDefinedTypes
Public Structure UDT_StorageUnit
    Public sUnit As String
    Public sSite As String
    Public sZone As String
    Public sUnitType As String
    ''' <summary>
    ''' The tare is a bare number; its unit is held separately in sTareUOM.
    ''' </summary>
    Public decTare As Decimal
    Public sTareUOM As String
    Public sCleaningNeeded As String
    Public sClean As String
    Public sLocation As String
    Public sTopHazard As String
    Public sLastWaste As String
End Structure
End Namespace
