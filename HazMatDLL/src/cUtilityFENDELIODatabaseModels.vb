''' <summary>
''' Defines plain row shapes for query results, each a class of String auto-properties whose names
''' mostly carry an HZ_ prefix. They carry no logic and differ only in which fields they hold.
''' </summary>
Public Class dblRestricted
    Public Property HZ_Waste As String
    Public Property WasteCodeDesc As String
    Public Property HZ_HazardClass As String
    Public Property HazardDesc As String

End Class
Public Class dblItemsDisposal
    Public Property HZ_TrackingiD As String
    Public Property HZ_DisposalRouteID As String
    Public Property HZ_Waste As String
    Public Property HZ_RouteDescription As String
    Public Property WasteDescription As String
End Class

Public Class dblWasteAndDesc
    Public Property HZ_Waste As String
    Public Property HZ_Description As String
End Class

''' <summary>
''' Shares the route and description fields of dblItemsDisposal, but holds HZ_Unit and HZ_LastWaste
''' in place of a tracking ID and waste code.
''' </summary>
Public Class dblUnitDisposal

    Public Property HZ_Unit As String
    Public Property HZ_DisposalRouteID As String
    Public Property HZ_LastWaste As String
    Public Property HZ_RouteDescription As String
    Public Property WasteDescription As String
End Class

Public Class dblUnit

    Public Property HZ_Unit As String

End Class

Public Class dblWasteHazardCheck

    Public Property HZ_Waste As String
    Public Property HZ_Description As String
    ''' <summary>
    ''' HZ_IsHazardous is held as a String, so its values are text rather than a Boolean.
    ''' </summary>
    Public Property HZ_IsHazardous As String

End Class

Public Class dblDistinct

    Public Property State As String

End Class
''' <summary>
''' Pairs a waste code with its hazardous marker, again as text.
''' </summary>
Public Class dblOtherWasteCodesInStorageUnit

    Public Property HZ_Waste As String
    Public Property HZ_IsHazardous As String

End Class
