''' <summary>
''' Forwards a message to the common web log and maps any log type other than error, warning, info
''' or debug to debug.
''' </summary>
Public Class cLog

    Public Shared Function WriteLine(ByVal sErr As String, ByVal eLogType As cEnums.eLogType) As Boolean

        If eLogType <> cEnums.eLogType.Err AndAlso eLogType <> cEnums.eLogType.Warning AndAlso eLogType <> cEnums.eLogType.Info AndAlso eLogType <> cEnums.eLogType.Debug Then
            eLogType = cEnums.eLogType.Debug
        End If

        FENDELIOWebCommonFunctions.WriteToLog(sErr, eLogType)
        ' Returns True whatever the write's outcome.
        Return True

    End Function


End Class
