''' <summary>
''' Returns the IsValid result of cUnit.ContainsQuantified for a unit. It first runs the shared
''' controller initialisation and rejects a blank unit. sLogData carries back either the failure
''' text or the call's message.
''' </summary>
Public Class Unit_ContainsQuantified
    Public Function GetUnit_ContainsQuantified(ByRef sLogData As String, ByVal sUnit As String, Optional ByVal id3 As String = "") As Boolean
        sLogData = ""
        Dim iLogType As Integer = 0
        ' The shared LogController and ControllerMethod are set before initialisation runs, so
        ' they are already in place for that call and for every WriteToLog below.
        LogController = "Unit_ContainsQuantified"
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
        If sUnit Is Nothing OrElse sUnit.Trim = "" Then
            sLogData = "Require Unit to proceed"
            WriteToLog(sLogData, 2)
            Return False
        End If

        mRetVal.r = cUnit.ContainsQuantified(sUnit)
        ' The message is copied back even when the result is valid, and the outcome of the lookup
        ' itself is not logged.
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
