' Value-type record for one waste zone within a site, with its department, default waste code and
' description, and flags for whether a location is required and for hazardous-only or
' non-hazardous-only use.
Namespace UserDefinedTypes
Public Structure UDT_WasteZone
    Public sSite As String
    Public sZone As String
    Public sDescription As String
    Public bLocationRequired As Boolean
    Public sDepartment As String
    Public sDefaultWasteCode As String
    Public sDefaultWasteDesc As String
    Public bHazOnly As Boolean
    Public bNonHazOnly As Boolean
End Structure
End Namespace
