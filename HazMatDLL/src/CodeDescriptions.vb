''' <summary>
''' Pairs a nullable code number with its description text.
''' </summary>
Public Class CodeDescriptions
        Public Property CodeNum As Integer?
        Public Property CodeDesc As String
    End Class
