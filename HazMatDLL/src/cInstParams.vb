' Reads single columns from HZP_InstParams, using the eField member name as the column name.
' Failures become cRetval errors or exceptions. GetStringField calls GetField and trims the result
' to a string, and ComahEnabled builds on GetStringField.
Imports HazMatDLL.My.Resources

Public Class cInstParams

    Public Enum eField
        HZ_ComahEnabled_YN
    End Enum

    Public Shared Function GetField(FieldName As eField, ByRef Value As Object) As cRetval
        sSQL = String.Format("SELECT {0} FROM HZP_InstParams", FieldName.ToString)
        If Not IMECdb.ExecuteScalar(Of String)(sSQL, Value, "U") Then
            Return New cRetval(eRetval.Error, String.Format(ResourcesNew.ERROR_Retrieving_Installation_Parameters_Field, FieldName.ToString))
        Else
            Return New cRetval(eRetval.Valid)
        End If

    End Function

    ''' <summary>
    ''' r and sSQL are shared by every call and thread, so overlapping calls overwrite each other's
    ''' values.
    ''' </summary>
    Private Shared r As cRetval
    Private Shared sSQL As String = ""

    Public Shared Function GetStringField(FieldName As eField, ByRef Value As String) As cRetval

        Dim v As Object = Nothing
        r = GetField(FieldName, v)
        If r.IsError Then Throw New Exception(r.Message)

        ' A null or empty result becomes an empty string, so a missing value reads the same as a
        ' blank one.
        If v Is Nothing OrElse String.IsNullOrEmpty(v) Then
            Value = ""
        Else
            Value = v.ToString.Trim
        End If

        Return New cRetval(eRetval.Valid)

    End Function

    Public Shared Function GetStringField(FieldName As eField) As String

        Dim v As Object = Nothing
        r = GetField(FieldName, v)

        If r.IsError Then Throw New Exception(r.Message)

        If v Is Nothing OrElse String.IsNullOrEmpty(v) Then
            v = ""
        End If

        Return v.ToString.Trim

    End Function


    Public Shared Function ComahEnabled() As Boolean
        ' Returns True only for Y in either case; a blank value gives False.
        Return (GetStringField(eField.HZ_ComahEnabled_YN).ToUpper = "Y")
    End Function


End Class
