''' <summary>
''' Checks a unit type with cUnitTypes.Exists after the shared controller initialisation and a blank
''' check. Only a lookup error or a failed precondition yields False. An unknown type yields True
''' with a warning, so the result says whether processing may continue, not whether the type exists.
''' </summary>
Public Class Validate_Unit_Type
    Public Function GetValidate_Unit_Type(ByRef sLogData As String, ByVal sUnitType As String, ByVal sWasteCode As String) As Boolean
        sLogData = ""
        Dim iLogType As Integer = 0
        LogController = "Validate_Unit_Type"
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
        If sUnitType Is Nothing OrElse sUnitType.Trim = "" Then
            sLogData = "Require Unit Type to proceed"
            WriteToLog(sLogData, 2)
            Return False
        End If

        mRetVal.r = cUnitTypes.Exists(sUnitType)

        ' An error is logged at level 1, and the call's message, when present, is appended to both
        ' the log entry and sLogData.
        If mRetVal.r.IsError = True Then
            sLogData = "Error when validating unit type"
            If mRetVal.r.Message Is Nothing OrElse mRetVal.r.Message.Trim = "" Then
                WriteToLog(sLogData, 1)
                Return False
            Else
                WriteToLog(sLogData & ": " & mRetVal.r.Message, 1)
                sLogData &= ": " & mRetVal.r.Message
                Return False
            End If

        ElseIf mRetVal.r.IsInvalid = True Then
            ' With a waste code the warning names it. For example, code W1 and type DRUM give "The
            ' Unit Type set for Profile ID W1, DRUM, is not valid so will not be used."
            If sWasteCode Is Nothing OrElse sWasteCode.Trim = "" Then
                sLogData = String.Format("The Unit Type of {0} is not valid so will not be used.", sUnitType)
            Else
                sLogData = String.Format("The Unit Type set for Profile ID {0}, {1}, is not valid so will not be used.", sWasteCode, sUnitType)
            End If
            WriteToLog(sLogData, 2)
            Return True
        End If

        ' Reached when neither IsError nor IsInvalid is set, and sLogData stays empty.
        WriteToLog("Unit Type ok", 3)
        Return True

    End Function

End Class
