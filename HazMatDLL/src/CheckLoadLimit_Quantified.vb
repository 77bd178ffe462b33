''' <summary>
''' Checks a quantity against a storage unit's load limit by validating the text inputs, turning the
''' true/false flags into Booleans and handing everything to
''' modCommonFuncs.CheckLoadLimit_Quantified. Before initialisation it sets the logging controller
''' and method on FENDELIOModelClass, and initialisation writes its own text into sLogData. Input
''' and initialisation failures are logged and return False. For an error or invalid check result,
''' the outcome goes either into sLogData (log style) or into a new FENDELIOMsg_Box entry built from
''' FENDELIOModelClass's message, style and header. True means every step passed and the check
''' result was neither error nor invalid.
''' </summary>
Public Class CheckLoadLimit_Quantified

    Public Function GetCheckLoadLimit_Quantified(ByRef sLogData As String, ByVal dQuantityInTransUOM As Decimal, ByVal sTransUOM As String,
                                                 ByVal sUnitID As String, ByVal sUnitType As String, ByVal sDisplayErrors As String,
                                                 ByVal sSumTransQtyAndQtyAlreadyInUnit As String, ByVal sMustBeAbleToConvertUnitsMaxQtyIntoTransUOM As String,
                                                 ByRef dUnitsMaxQtyInTareUOM As Decimal, ByRef dUnitsMaxQtyInTransUOM As Decimal,
                                                 ByRef MyFENDELIOMsg_Box As List(Of FENDELIOMsg_Box)
                                                 ) As Boolean

        ' The list is replaced on every call, so entries the caller passed in are never kept, and
        ' it is empty on every early return.
        MyFENDELIOMsg_Box = New List(Of FENDELIOMsg_Box)

        sLogData = ""
        Dim iLogType As Integer = 0 'Debug type log

        FENDELIOModelClass.LogController = "CheckLoadLimit_Quantified"
        FENDELIOModelClass.ControllerMethod = "GET"
        ' On failure the log type is 1 if the result is an error and 2 otherwise, and the
        ' initialisation text already in sLogData is what gets logged.
        mRetVal.r = cCommon.FENDELIOControllerInitialialisation(sLogData)

        If Not mRetVal.r.IsValid Then
            iLogType = 2 'Error
            If mRetVal.r.IsError Then iLogType = 1 'Error
            WriteToLog(sLogData, iLogType)
            Return False
        End If

        ' A missing or blank TransUOM is the only input that always stops the call.
        If IsNothing(sTransUOM) Then
            sLogData = "Require TransUOM to proceed"
            WriteToLog(sLogData, 2)
            Return False
        ElseIf sTransUOM.Trim = "" Then
            sLogData = "Require TransUOM to proceed"
            WriteToLog(sLogData, 2)
            Return False
        End If

        ' Nothing or whitespace-only becomes an empty string, but a non-blank ID keeps any
        ' surrounding spaces, because the trimmed value is only compared and never stored.
        If IsNothing(sUnitID) Then sUnitID = ""
        If sUnitID.Trim = "" Then sUnitID = ""

        If IsNothing(sUnitType) Then sUnitType = ""
        If sUnitType.Trim = "" Then sUnitType = ""

        ' Each flag below is parsed the same way: Nothing or blank keeps the default, and "true"
        ' or "false" in any case and padding sets it. Any other text logs an error and returns
        ' False; for example " Yes " fails. The defaults are False, True, False.
        Dim bDisplayErrors As Boolean = False
        If Not IsNothing(sDisplayErrors) Then
            If sDisplayErrors.Trim <> "" Then
                If sDisplayErrors.Trim.ToUpper = "FALSE" Then
                    bDisplayErrors = False
                ElseIf sDisplayErrors.Trim.ToUpper = "TRUE" Then
                    bDisplayErrors = True
                Else
                    sLogData = "Require DisplayErrors to be set to true or false"
                    WriteToLog(sLogData, 2)
                    Return False
                End If
            End If
        End If

        Dim bSumTransQtyAndQtyAlreadyInUnit As Boolean = True
        If Not IsNothing(sSumTransQtyAndQtyAlreadyInUnit) Then
            If sSumTransQtyAndQtyAlreadyInUnit.Trim <> "" Then
                If sSumTransQtyAndQtyAlreadyInUnit.Trim.ToUpper = "FALSE" Then
                    bSumTransQtyAndQtyAlreadyInUnit = False
                ElseIf sSumTransQtyAndQtyAlreadyInUnit.Trim.ToUpper = "TRUE" Then
                    bSumTransQtyAndQtyAlreadyInUnit = True
                Else
                    sLogData = "Require SumTransQtyAndQtyAlreadyInUnit to be set to true or false"
                    WriteToLog(sLogData, 2)
                    Return False
                End If
            End If
        End If

        Dim bMustBeAbleToConvertUnitsMaxQtyIntoTransUOM As Boolean = False
        If Not IsNothing(sMustBeAbleToConvertUnitsMaxQtyIntoTransUOM) Then
            If sMustBeAbleToConvertUnitsMaxQtyIntoTransUOM.Trim <> "" Then
                If sMustBeAbleToConvertUnitsMaxQtyIntoTransUOM.Trim.ToUpper = "FALSE" Then
                    bMustBeAbleToConvertUnitsMaxQtyIntoTransUOM = False
                ElseIf sMustBeAbleToConvertUnitsMaxQtyIntoTransUOM.Trim.ToUpper = "TRUE" Then
                    bMustBeAbleToConvertUnitsMaxQtyIntoTransUOM = True
                Else
                    sLogData = "Require MustBeAbleToConvertUnitsMaxQtyIntoTransUOM to be set to true or false"
                    WriteToLog(sLogData, 2)
                    Return False
                End If
            End If
        End If


        mRetVal.r = modCommonFuncs.CheckLoadLimit_Quantified(dQuantityInTransUOM, sTransUOM, sUnitID, sUnitType, bDisplayErrors, bSumTransQtyAndQtyAlreadyInUnit,
                                                                bMustBeAbleToConvertUnitsMaxQtyIntoTransUOM,
                                                                If(dUnitsMaxQtyInTareUOM = 0, 0, dUnitsMaxQtyInTareUOM),
                                                                If(dUnitsMaxQtyInTransUOM = 0, 0, dUnitsMaxQtyInTransUOM)
                                                                )
        ' RetVal is the numeric form of the result type, or Nothing if it cannot be converted.
        Dim RetVal As Integer?
        Try
            RetVal = Convert.ToInt32(mRetVal.r.Type)
        Catch ex As Exception
            RetVal = Nothing
        End Try
        ' Only error or invalid results produce output; a valid or any other result type falls
        ' through to True.
        If mRetVal.r.IsError Or mRetVal.r.IsInvalid Then
            Dim sTMsg As String = FENDELIOModelClass.sMsgBoxMessage
            Dim sTstyle As eAction_Box = FENDELIOModelClass.iStyle
            Dim sTheader As String = FENDELIOModelClass.sScreenHeader
            ' In log style, no box entry is added and the result message is returned through
            ' sLogData, or an empty string when that message is Nothing or blank.
            If sTstyle = eAction_Box.Style_Log Then
                If IsNothing(mRetVal.r.Message) = True Then
                    sLogData = ""
                    Return False 'skip exit if IsNothing
                Else
                    If mRetVal.r.Message.Trim = "" Then
                        sLogData = ""
                        Return False 'skip exit if IsNothing
                    End If
                End If

                sLogData = mRetVal.r.Message
                Return False
            Else
                ' If the style cannot be converted, the entry still gets added with a Nothing
                ' style.
                Dim iStyle As Integer?
                Try
                    iStyle = Convert.ToInt32(sTstyle)
                Catch ex As Exception
                    iStyle = Nothing
                End Try
                ' The box entry takes its text, style and header from FENDELIOModelClass, not from
                ' the result.
                MyFENDELIOMsg_Box.Add(New FENDELIOMsg_Box() With {.Message = sTMsg, .Style = iStyle, .ScreenHeader = sTheader, .RetVal = RetVal, .RetMessage = mRetVal.r.Message})
            End If
            ' The call reports failure even after a box entry is added, so callers must read the
            ' list to show the message.
            Return False
        End If


        Return True


    End Function


End Class
