Public Class modHZ1005_ValidateLotNumber
    ''' <summary>
    ''' True only when the lot is non-blank and ValidateLotNumber both returns True and sets
    ''' bProceedToNextScreen. id3 is not read.
    ''' </summary>
    Public Function GetmodHZ1005_ValidateLotOrderNumber(ByRef sLogData As String, _
                                                        ByVal sLotNumber As String, _
                                                        ByRef bProceedToNextScreen As Boolean, _
                                                        Optional ByVal id3 As String = "") As Boolean

        'WRITTEN FOR THE XAMARIN MOBILE PROJECT TO CONSUME FROM VB.
        'NOTES:
        '      - Pass arguments in By Value as required.
        '      - Pass arguments in By Reference as required for values to be passed back to the C# code.

        'assume the best
        sLogData = ""
        Dim iHz_Cls_Dbg_Level As Integer = 0

        Const m_csMethodIdentifier As String = "modHZ1005_ValidateLotOrderNumber"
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

        If (sLotNumber Is Nothing OrElse sLotNumber.Trim = "") Then
            sLogData = "Require LotNumber to proceed"
            Call WriteToLog(sLogData, 2)
            Return False
        End If

        ' Reset so a True left over from the caller cannot let an invalid lot through.
        bProceedToNextScreen = False

        Dim bReturn As Boolean = False
        bReturn = modHZ1005.ValidateLotNumber(sLotNumber, bProceedToNextScreen)
        ' Either a False return or a False proceed flag fails the check.
        If Not bProceedToNextScreen Or Not bReturn Then
            Dim sMsgTitle As String = ""
            Dim sMsgText As String = ""
            ' The message text comes from Get_Message_Attributes, not from the validation call.
            retVal = Get_Message_Attributes(sMsgTitle, sMsgText)
            ' Only the title is trimmed. Title "Lot " and text "Not found" give "Lot, Not found".
            sLogData = sMsgTitle.Trim & ", " & sMsgText
            Return False
        End If

        Return True

    End Function

End Class
