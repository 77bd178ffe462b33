Public Class modHZ1005_ValidateWasteQuantity
    ''' <summary>
    ''' decQuantity receives the quantity from ValidateWasteQuantity. Both flags are ByRef and may
    ''' come back changed.
    ''' </summary>
    Public Function GetmodHZ1005_ValidateWasteQuantity(ByRef sLogData As String, _
                                                       ByVal sQuantity As String, _
                                                       ByRef bWasInputFromScreen As Boolean, _
                                                       ByRef bProceedToNextScreen As Boolean, _
                                                       ByRef decQuantity As Decimal) As Boolean

        'WRITTEN FOR THE XAMARIN MOBILE PROJECT TO CONSUME FROM VB.
        'NOTES:
        '      - Pass arguments in By Value as required.
        '      - Pass arguments in By Reference as required for values to be passed back to the C# code.

        'assume the best
        sLogData = ""
        Dim iHz_Cls_Dbg_Level As Integer = 0

        Const m_csMethodIdentifier As String = "modHZ1005_ValidateWasteQuantity"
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

        ' On this early return and the ones above, decQuantity keeps whatever the caller passed
        ' in.
        If (sQuantity Is Nothing OrElse sQuantity.Trim = "") Then
            sLogData = "Require Quantity to proceed"
            Call WriteToLog(sLogData, 2)
            Return False
        End If

        Dim bReturn As Boolean = False
        ' Zeroed before the call, so from here on the caller sees 0 unless the validator sets a
        ' value.
        decQuantity = 0

        bReturn = modHZ1005.ValidateWasteQuantity(bWasInputFromScreen, sQuantity, decQuantity, bProceedToNextScreen)
        ' Either a False return or a False proceed flag fails the check, even if decQuantity was
        ' set.
        If Not bProceedToNextScreen Or Not bReturn Then
            Dim sMsgTitle As String = ""
            Dim sMsgText As String = ""
            retVal = Get_Message_Attributes(sMsgTitle, sMsgText)
            ' Only the title is trimmed, so sLogData reads "title, text".
            sLogData = sMsgTitle.Trim & ", " & sMsgText
            Return False
        End If

        Return True

    End Function

End Class
