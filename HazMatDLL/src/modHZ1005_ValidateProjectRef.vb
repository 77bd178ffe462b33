Imports HazMat.DataObjects

Public Class modHZ1005_ValidateProjectRef

    ''' <summary>
    ''' bWasInputFromScreen is passed ByRef to ValidateProjectRef, so the caller may see it changed.
    ''' The proceed flag stays local and is not returned.
    ''' </summary>
    Public Function GetmodHZ1005_ValidateProjectRef(ByRef sLogData As String, _
                                                    ByVal sProjectRef As String, _
                                                    ByRef bWasInputFromScreen As Boolean) As Boolean

        'WRITTEN FOR THE XAMARIN MOBILE PROJECT TO CONSUME FROM VB.
        'NOTES:
        '      - Pass arguments in By Value as required.
        '      - Pass arguments in By Reference as required for values to be passed back to the C# code.

        'assume the best
        sLogData = ""
        Dim iHz_Cls_Dbg_Level As Integer = 0

        Const m_csMethodIdentifier As String = "modHZ1005_ValidateProjectRef"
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

        If (sProjectRef Is Nothing OrElse sProjectRef.Trim = "") Then
            sLogData = "Require ProjectRef to proceed"
            Call WriteToLog(sLogData, 2)
            Return False
        End If

        Dim bProceedToNextScreen As Boolean = False

        Dim bReturn As Boolean = False
        ' Argument order differs from the other validators here: the screen flag comes first.
        bReturn = modHZ1005.ValidateProjectRef(bWasInputFromScreen, sProjectRef, bProceedToNextScreen)
        ' Either a False return or a False proceed flag fails the check.
        If Not bProceedToNextScreen Or Not bReturn Then
            Dim sMsgTitle As String = ""
            Dim sMsgText As String = ""
            retVal = Get_Message_Attributes(sMsgTitle, sMsgText)
            ' Only the title is trimmed, so sLogData reads "title, text".
            sLogData = sMsgTitle.Trim & ", " & sMsgText
            Return False
        End If

        ' On this path retVal still holds the initialisation result, so any message from that call
        ' is returned even when the check passes.
        If retVal.Message Is Nothing OrElse retVal.Message.Trim = "" Then
            sLogData = ""
        Else
            sLogData = retVal.Message
        End If

        Return True


    End Function

End Class
