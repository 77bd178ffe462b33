''' <summary>
''' Returns the IsValid result of cZone.IsCompliance for a site and zone. It first runs the shared
''' controller initialisation and checks that site and zone are both non-blank. Whatever the
''' outcome, the call's message is returned in sLogData, and the result itself is not logged.
''' </summary>
Public Class Zone_Compliance
    Public Function GetZone_Compliance(ByRef sLogData As String, ByVal sSite As String, ByVal sZone As String) As Boolean
        sLogData = ""
        Dim iLogType As Integer = 0
        LogController = "Zone_Compliance"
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
        ' Site is checked before zone, so when both are blank only the site message is reported.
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

        mRetVal.r = cZone.IsCompliance(sSite, sZone)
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
