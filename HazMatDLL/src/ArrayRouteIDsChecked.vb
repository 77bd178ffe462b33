''' <summary>
''' Wraps a single route ID string in one settable property.
''' </summary>
Public Class ArrayRouteIDsChecked
    Public Property RouteID As String
End Class
