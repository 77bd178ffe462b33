''' <summary>
''' Pairs a field name with a value of any type, held as Object.
''' </summary>
Public Class FENDELIOSqlParameter
    Public Property FieldName As String
    Public Property FieldValue As Object
End Class
