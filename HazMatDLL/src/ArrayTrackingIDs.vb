''' <summary>
''' Wraps a single tracking ID string in one settable property.
''' </summary>
Public Class ArrayTrackingIDs
    Public Property TrackingID As String
End Class
