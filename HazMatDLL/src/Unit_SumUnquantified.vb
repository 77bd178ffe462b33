''' <summary>
''' Fetches a summed unquantified amount for a unit into the ByRef dWasteQuantityAlreadyInBin. It
''' first runs the shared controller initialisation and a blank-unit check. It returns True only
''' when cUnit.SumUnquantified reports valid.
''' </summary>
Public Class Unit_SumUnquantified
    Public Function GetUnit_SumUnquantified(ByRef sLogData As String, ByVal sUnit As String, ByRef dWasteQuantityAlreadyInBin As Decimal) As Boolean
        sLogData = ""
        Dim iLogType As Integer = 0
        LogController = "Unit_SumUnquantified"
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

        ' Zeroed before the call, so the caller sees 0 rather than its own input if the sum leaves
        ' it unchanged. On the early returns above, the caller's value is kept.
        dWasteQuantityAlreadyInBin = 0

        mRetVal.r = cUnit.SumUnquantified(sUnit, dWasteQuantityAlreadyInBin)

        ' Unlike the sibling checks, sLogData takes the call's message only on failure and stays
        ' empty on success.
        If mRetVal.r.IsValid Then
            Return True
        Else
            If mRetVal.r.Message Is Nothing OrElse mRetVal.r.Message.Trim = "" Then
                sLogData = ""
            Else
                sLogData = mRetVal.r.Message
            End If
            Return False
        End If

    End Function

End Class
