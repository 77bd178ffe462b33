Public Class modHZ1005_ValidateSampleRef
    ''' <summary>
    ''' id2 and id3 are not read. The proceed flag is local, so callers only see the Boolean result
    ''' and sLogData.
    ''' </summary>
    Public Function GetmodHZ1005_ValidateSampleRef(ByRef sLogData As String, _
                                                   ByVal sSampleRef As String, _
                                                   Optional ByVal id2 As String = "", _
                                                   Optional ByVal id3 As String = "") As Boolean

        'WRITTEN FOR THE XAMARIN MOBILE PROJECT TO CONSUME FROM VB.
        'NOTES:
        '      - Pass arguments in By Value as required.
        '      - Pass arguments in By Reference as required for values to be passed back to the C# code.

        'assume the best
        sLogData = ""
        Dim iHz_Cls_Dbg_Level As Integer = 0

        Const m_csMethodIdentifier As String = "modHZ1005_ValidateSampleRef"
        Const m_csControllerMethod As String = "GET"


        FENDELIOModelClass.LogController = m_csMethodIdentifier
        FENDELIOModelClass.ControllerMethod = m_csControllerMethod

        'establish a connection to the db.
        retVal = cCommon.FENDELIOControllerInitialialisation(sLogData)
        If Not retVal.IsValid Then
            '28/11/17 ccordingly, no point proceeding.
            iHz_Cls_Dbg_Level = 2
            If retVal.IsError Then iHz_Cls_Dbg_Level = 1

            'add to any other data to be returned to atypical user.
            Call WriteToLog(sLogData, iHz_Cls_Dbg_Level)
            Return False
        End If

        If (sSampleRef Is Nothing OrElse sSampleRef.Trim = "") Then
            sLogData = "Require SampleRef to proceed"
            Call WriteToLog(sLogData, 2)
            Return False
        End If

        Dim bProceedToNextScreen As Boolean = False

        Dim bReturn As Boolean = False
        ' The sample reference is passed unchanged; only the blank check above is done here.
        bReturn = modHZ1005.ValidateSampleRef(sSampleRef, bProceedToNextScreen)
        ' Either a False return or a False proceed flag fails the check.
        If Not bProceedToNextScreen Or Not bReturn Then
            Dim sMsgTitle As String = ""
            Dim sMsgText As String = ""
            retVal = Get_Message_Attributes(sMsgTitle, sMsgText)
            ' Only the title is trimmed, so sLogData reads "title, text".
            sLogData = sMsgTitle.Trim & ", " & sMsgText
            Return False
        End If

        ' On this path retVal still holds the initialisation result, so its message, if any, is
        ' returned on success.
        If retVal.Message Is Nothing OrElse retVal.Message.Trim = "" Then
            sLogData = ""
        Else
            sLogData = retVal.Message
        End If

        Return True

    End Function

End Class
