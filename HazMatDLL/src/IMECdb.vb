Imports System.Collections.Generic
Imports HazMat.Utils.Helpers
Imports Xamarin.Forms

''' <summary>
''' Every wrapper stores its result in mRetVal.r, replacing the previous one. On failure, the
''' Boolean forms send the message text to MessagingCenter under "ERROR". The _cRetval forms only
''' return the result.
''' </summary>
Public Class IMECdb

    ''' <summary>
    ''' Execute Scalar SQL command to return a single value
    ''' </summary>
    ''' <typeparam name="T">Class to cast values into</typeparam>
    ''' <param name="sSQL">SQL command to run in the scalar form</param>
    ''' <param name="objReturned">One value returned</param>
    ''' <param name="sSource">SQLite / SQL Server</param>
    ''' <returns>Boolean result captured from the mRetVal.r field</returns>
    Public Shared Function ExecuteScalar(Of T As Class)(ByVal sSQL As String, ByRef objReturned As Object, Optional ByVal sSource As String = "U") As Boolean
        mRetVal.r = FENDELIOHazCommonFunctions.FENDELIOExecuteScalar(Of T)(sSQL, objReturned, sSource)

        ' Stays False unless the result is Valid. Every result that is not Valid, Invalid
        ' included, sends the message.
        ExecuteScalar = False
        If mRetVal.r.IsValid Then
            ExecuteScalar = True
        Else
            ' Subscribers to "ERROR" on the Application receive the failure text, sent with
            ' Globals.App as the sender.
            MessagingCenter.Send(Of Xamarin.Forms.Application, String)(Globals.App, "ERROR", mRetVal.r.Message)
        End If
    End Function
    ''' <summary>
    ''' Execute Scalar SQL command to return a single value
    ''' </summary>
    ''' <typeparam name="T">Class to cast values into</typeparam>
    ''' <param name="sSQL">SQL command to run in the scalar form</param>
    ''' <param name="objReturned">One value returned</param>
    ''' <param name="sSource">SQLite / SQL Server</param>
    ''' <returns>Result stored in the mRetVal.r field</returns>
    Public Shared Function ExecuteScalar_cRetval(Of T As Class)(ByVal sSQL As String, ByRef objReturned As Object, Optional ByVal sSource As String = "U") As cRetval
        ' No message is sent on failure. The caller has to read the returned cRetval.
        mRetVal.r = FENDELIOHazCommonFunctions.FENDELIOExecuteScalar(Of T)(sSQL, objReturned, sSource)
        Return mRetVal.r
    End Function
    ''' <summary>
    ''' Execute Stored Procedures
    ''' </summary>
    ''' <param name="sStoredProcedureName">Stored Procedure name to run</param>
    ''' <param name="dt">return dataset</param>
    ''' <param name="parms">List of parameters to pass to the stored procedure</param>
    ''' <returns>Boolean result captured from the mRetVal.r field</returns>
    Public Shared Function ExecuteStoredProc(ByVal sStoredProcedureName As String, ByRef dt As List(Of Object), ByVal parms As List(Of FENDELIOSqlParameter), Optional ByVal sSource As String = "U") As Boolean
        mRetVal.r = FENDELIOHazCommonFunctions.FENDELIOExecuteStoredProc(sStoredProcedureName, dt, parms, sSource)

        ExecuteStoredProc = False
        If mRetVal.r.IsValid Then
            ExecuteStoredProc = True
        Else
            MessagingCenter.Send(Of Xamarin.Forms.Application, String)(Globals.App, "ERROR", mRetVal.r.Message)
        End If
    End Function
    ''' <summary>
    ''' Execute Stored Procedures
    ''' </summary>
    ''' <param name="sStoredProcedureName">Stored Procedure name to run</param>
    ''' <param name="dt">return dataset</param>
    ''' <param name="parms">List of parameters to pass to the stored procedure</param>
    ''' <returns>Result stored in the mRetVal.r field</returns>
    Public Shared Function ExecuteStoredProc_cRetval(ByVal sStoredProcedureName As String, ByRef dt As List(Of Object), ByVal parms As List(Of FENDELIOSqlParameter), Optional ByVal sSource As String = "U") As cRetval
        mRetVal.r = FENDELIOHazCommonFunctions.FENDELIOExecuteStoredProc(sStoredProcedureName, dt, parms, sSource)
        Return mRetVal.r
    End Function
    ''' <summary>
    ''' Execute Query
    ''' </summary>
    ''' <param name="sSQL">SQL command to run in the scalar form</param>
    ''' <param name="dt">Result (will be of class T)</param>
    ''' <param name="sSource">SQLite / SQL Server</param>
    ''' <returns>Boolean result captured from the mRetVal.r field</returns>
    Public Shared Function ExecuteQuery(Of T As New)(ByVal sSQL As String, ByRef dt As List(Of T), Optional ByVal sSource As String = "U") As Boolean
        ' This calls FENDELIOExecuteCommandQuery, while ExecuteQuery_cRetval calls
        ' FENDELIOExecuteQuery, so the two forms need not behave alike.
        mRetVal.r = FENDELIOHazCommonFunctions.FENDELIOExecuteCommandQuery(Of T)(sSQL, dt, Nothing, "DT", sSource)

        ExecuteQuery = False
        If mRetVal.r.IsValid Then
            ExecuteQuery = True
        ElseIf mRetVal.r.IsInvalid Then
            ExecuteQuery = True
        Else
            MessagingCenter.Send(Of Xamarin.Forms.Application, String)(Globals.App, "ERROR", mRetVal.r.Message)
        End If

    End Function
    ''' <summary>
    ''' Execute Query
    ''' </summary>
    ''' <param name="sSQL">SQL command to run in the scalar form</param>
    ''' <param name="dt">Result (will be of class T)</param>
    ''' <param name="sSource">SQLite / SQL Server</param>
    ''' <returns>Result stored in the mRetVal.r field</returns>
    Public Shared Function ExecuteQuery_cRetval(Of T As New)(ByVal sSQL As String, ByRef dt As List(Of T), Optional ByVal sSource As String = "U") As cRetval
        mRetVal.r = FENDELIOHazCommonFunctions.FENDELIOExecuteQuery(Of T)(sSQL, dt, Nothing, "DT", sSource)
        Return mRetVal.r
    End Function
    ''' <summary>
    ''' Execute non-scalar (insert, delete, update) SQL command and return count of records affected, if any
    ''' </summary>
    ''' <param name="sSQL">Non-scalar SQL command</param>
    ''' <param name="sSource">SQL Server / SQLite</param>
    ''' <returns>Boolean result captured from the mRetVal.r field</returns>
    Public Shared Function ExecuteNonQuery(ByVal sSQL As String, Optional ByVal sSource As String = "U") As Boolean
        Dim iRowsEffected As Integer = 0
        mRetVal.r = FENDELIOHazCommonFunctions.FENDELIOExecuteNonQuery(sSQL, iRowsEffected, sSource)

        ExecuteNonQuery = False
        ' A command that succeeds but affects no rows still returns False and sends the ERROR
        ' message.
        If mRetVal.r.IsValid And iRowsEffected > 0 Then
            ExecuteNonQuery = True
        Else
            MessagingCenter.Send(Of Xamarin.Forms.Application, String)(Globals.App, "ERROR", mRetVal.r.Message)
        End If

    End Function
    ''' <summary>
    ''' Execute non-scalar (insert, update, delete) SQL command and return count of records affected, if any
    ''' </summary>
    ''' <param name="sSQL">Non-scalar SQL command</param>
    ''' <param name="sSource">SQL Server / SQLite</param>
    ''' <returns>Result stored in the mRetVal.r field</returns>
    Public Shared Function ExecuteNonQuery_cRetval(ByVal sSQL As String, Optional ByVal sSource As String = "U") As cRetval
        Dim iRowsEffected As Integer = 0
        mRetVal.r = FENDELIOHazCommonFunctions.FENDELIOExecuteNonQuery(sSQL, iRowsEffected, sSource)
        Return mRetVal.r
    End Function
    ''' <summary>
    ''' RecordExist - Determines whether the query returns a record
    ''' </summary>
    ''' <typeparam name="T">Generic type returned by the SQL</typeparam>
    ''' <param name="sSQL">SQL to execute</param>
    ''' <param name="bRecordExists">True or False depending on resulting table has data</param>
    ''' <param name="sSource">SQL Source</param>
    ''' <returns>Boolean result captured from the mRetVal.r field</returns>
    Public Shared Function RecordExist(Of T As New)(ByVal sSQL As String, ByRef bRecordExists As Boolean, Optional ByVal sSource As String = "U") As Boolean
        ' Cleared first, so a failed query leaves it False.
        bRecordExists = False
        Dim dt As List(Of T) = Nothing
        ' Unlike ExecuteQuery, an Invalid result is treated as a failure here. Nothing is passed
        ' where ExecuteQuery passes "DT".
        mRetVal.r = FENDELIOHazCommonFunctions.FENDELIOExecuteQuery(Of T)(sSQL, dt, Nothing, Nothing, sSource)
        If (Not mRetVal.r.IsValid) Then
            MessagingCenter.Send(Of Xamarin.Forms.Application, String)(Globals.App, "ERROR", mRetVal.r.Message)
            Return False
        End If
        bRecordExists = (dt.Count > 0)
        Return True
    End Function

    ''' <summary>
    ''' Goes through ExecuteScalar_cRetval, so failures are returned without an ERROR message.
    ''' </summary>
    Public Class FENDELIOConnection
        ''' <summary>
        ''' Execute Scalar SQL command to return a single value
        ''' </summary>
        ''' <typeparam name="T">Class to cast values into</typeparam>
        ''' <param name="sSQL">SQL command to run in the scalar form</param>
        ''' <param name="objReturned">One value returned</param>
        ''' <param name="sSource">SQLite / SQL Server</param>
        Public Shared Function ExecuteScalar(Of T As Class)(ByVal sSQL As String, ByRef objReturned As Object, Optional ByVal sSource As String = "U") As cRetval
            mRetVal.r = IMECdb.ExecuteScalar_cRetval(Of T)(sSQL, objReturned, sSource)
            Return mRetVal.r
        End Function

    End Class

End Class
