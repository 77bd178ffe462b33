' Value-type record pairing a code and description with external and internal label formats.
Namespace UserDefinedTypes
Public Structure UDT_LabSmall
    Public sLabSmallCode As String
    Public sDesc As String
    Public sExternalLabelFormat As String
    Public sInternalLabelFormat As String
End Structure
End Namespace
