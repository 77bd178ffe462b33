Imports SQLite

''' <summary>
''' A storage unit's system history for display: each activity with the descriptions of its code
''' and type, newest first.
''' </summary>
Public Class cSysHistory

    Public Shared Function GetSystemHistroy(Unit As String, <Runtime.InteropServices.Out> ByRef Items As List(Of System_History_Records)) As cRetval
        ' Items is set to an empty list first, so a caller that gets an Error result still
        ' receives an empty list, not Nothing.
        Items = New List(Of System_History_Records)
        Try
            Using conn As SQLiteConnection = DependencyService.Get(Of ISQLite).GetConnection(True)
                ' The unit matches case-insensitively with surrounding spaces ignored, so " ab1 "
                ' finds rows stored as "AB1". The LEFT JOINs keep history rows whose code or type
                ' has no description, leaving those descriptions null. The creation time is stored
                ' as Unix seconds and returned as date text.
                Items = conn.Query(Of System_History_Records)(
                    "SELECT h.HZ_TrackingID, h.HZ_SourceObject, h.HZ_SourceQty, h.HZ_TargetObject, h.HZ_TargetQty, h.HZ_InUnit, h.HZ_Site, h.HZ_Comment, " &
                    "h.HZ_RowCreatedBy, h.HZ_RowCreatedBy AS HZ_AuditUserName, datetime(h.HZ_RowCreatedOn, 'unixepoch') AS HZ_AuditDateTimeStamp, " &
                    "c.HZ_Description AS ActCodes_DESC, t.HZ_Description AS ActType_DESC " &
                    "FROM HZP_System_History h " &
                    "LEFT JOIN HZT_System_Activity_Codes c ON c.HZ_ActivityCode = h.HZ_ActivityCode " &
                    "LEFT JOIN HZT_System_Activity_Types t ON t.HZ_ActivityType = c.HZ_ActivityType " &
                    "WHERE UPPER(TRIM(h.HZ_InUnit)) = UPPER(TRIM(?)) ORDER BY h.HZ_RowCreatedOn DESC", Unit)
            End Using
            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            ' Exceptions are returned as Error results with their message and are never rethrown.
            Return New cRetval(eRetval.Error, "Exception within cSysHistory.GetSystemHistroy(). Ex = " & ex.Message)
        End Try
    End Function

End Class
