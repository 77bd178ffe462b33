' Value-type record for one dangerous-goods entry: symbols, proper shipping name, hazard class, UN
' number, packaging group and label.
Namespace UserDefinedTypes
Public Structure UDT_DangerousGoodsList
    Public Symbols As String
    Public ProperShippingName As String
    Public HazardClass As String
    Public UNNumber As String
    Public PackagingGroup As String
    Public Label As String
End Structure

End Namespace
