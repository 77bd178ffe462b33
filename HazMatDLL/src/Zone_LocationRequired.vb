''' <summary>
''' Returns the IsValid result of cZone.LocationRequired for a site and zone. It first runs the
''' shared controller initialisation and non-blank checks on site, then zone.
''' </summary>
Public Class Zone_LocationRequired
    Public Function GetZone_LocationRequired(ByRef sLogData As String, ByVal sSite As String, ByVal sZone As String) As Boolean
        sLogData = ""
        Dim iLogType As Integer = 0
        LogController = "Zone_LocationRequired"
        ControllerMethod = "GET"
        mRetVal.r = cCommon.FENDELIOControllerInitialialisation(sLogData)
        If mRetVal.r.IsValid = False Then
            iLogType = 2
            If mRetVal.r.IsError = True Then
                iLogType = 1
            End If
            WriteToLog(sLogData, iLogType)
            Return False
        End If
        If sSite Is Nothing OrElse sSite.Trim = "" Then
            sLogData = "Require Site to proceed"
            WriteToLog(sLogData, 2)
            Return False
        End If
        If sZone Is Nothing OrElse sZone.Trim = "" Then
            sLogData = "Require Zone to proceed"
            WriteToLog(sLogData, 2)
            Return False
        End If

        mRetVal.r = cZone.LocationRequired(sSite, sZone)
        ' The message is copied back whether or not the call is valid, so sLogData may carry text
        ' on a True result. The outcome is not logged.
        If mRetVal.r.Message Is Nothing OrElse mRetVal.r.Message.Trim = "" Then
            sLogData = ""
        Else
            sLogData = mRetVal.r.Message
        End If

        If mRetVal.r.IsValid Then
            Return True
        Else
            Return False

        End If

    End Function

End Class
