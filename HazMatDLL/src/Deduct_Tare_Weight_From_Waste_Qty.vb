' Applies the tare weight of a storage unit to a waste quantity, reporting success or failure. The
' method sets the shared controller fields and runs the common initialisation. It requires both
' unit-of-measure codes and parses the DisplayErrors and WeightIsOK text flags. It then passes
' everything to modCommonFunctions.DeductTareWeightFromWasteQty. A failed deduction or a false
' weight flag is turned into a "type, text" message in sLogData.
Imports HazMat.DataObjects

Public Class Deduct_Tare_Weight_From_Waste_Qty

    Public Function GetmodDeduct_Tare_Weight_From_Waste_Qty(ByRef sLogData As String, _
                ByRef dStorageUnitTareQty As Decimal, _
                ByRef sStorageUnitTareUOM As String, _
                ByRef dQuantityInTransUOM As Decimal, _
                ByRef sTransUOM As String, _
                ByRef sDisplayErrors As String, _
                ByRef sWeightIsOK As String _
                ) As Boolean

        Dim rtList As New List(Of DeductTareWeightFromWasteQty)
        sLogData = ""
        Dim iLogType As Integer = 0

        'Set ModelClass.LogController
        FENDELIOModelClass.LogController = "Deduct_Tare_Weight_From_Waste_Qty"
        'Set ModelClass.ControllerMethod
        FENDELIOModelClass.ControllerMethod = "GET"
        'Call Standard Controller initialisation procedures
        mRetVal.r = cCommon.FENDELIOControllerInitialialisation(sLogData)
        If Not mRetVal.r.IsValid() Then
            'Initialisation failure
            If mRetVal.r.IsError() Then iLogType = 1 Else iLogType = 2
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, iLogType)
            Return False
        ElseIf sStorageUnitTareUOM Is Nothing OrElse sStorageUnitTareUOM.Trim() = "" Then
            sLogData = "Require StorageUnitTareUOM to proceed"
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
            Return False
        Else

            ' This local starts at 0 and receives the adjusted quantity from the deduction call.
            Dim dQuantityInTransUOMAdjusted As New Nullable(Of Decimal)(0)

            ' The transaction unit is checked here, after initialisation and the tare unit check,
            ' so a missing tare unit is the error reported first.
            If sTransUOM Is Nothing OrElse sTransUOM.Trim() = "" Then
                sLogData = "Require TransUOM to proceed"
                FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
                Return False
            Else
                Dim bDisplayErrors As Boolean = True
                ' A blank or missing value keeps the default of True. Matching ignores case and
                ' spaces, so " False " gives False. Any other text, such as "no", fails the call.
                If sDisplayErrors Is Nothing OrElse sDisplayErrors.Trim() = "" Then
                ElseIf sDisplayErrors.Trim().ToUpper() = "FALSE" Then
                    bDisplayErrors = False
                ElseIf sDisplayErrors.Trim().ToUpper() = "TRUE" Then
                    bDisplayErrors = True
                Else
                    sLogData = "Require DisplayErrors to be set to true or false"
                    FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
                    Return False
                End If

                Dim bWeightIsOK As Boolean = True
                ' This is parsed the same way as DisplayErrors: blank means True, "true" or
                ' "false" in any case is accepted, and anything else fails.
                If sWeightIsOK Is Nothing OrElse sWeightIsOK.Trim() = "" Then
                ElseIf sWeightIsOK.Trim().ToUpper = "FALSE" Then
                    bWeightIsOK = False
                ElseIf sWeightIsOK.Trim().ToUpper = "TRUE" Then
                    bWeightIsOK = True
                Else
                    sLogData = "Require WeightIsOK to be set to true or false"
                    FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
                    Return False
                End If

                ' Do validations
                Dim bDeductTareWeight As Boolean = False

                ' The storage unit tare, the transaction quantity, both unit codes and the two
                ' parsed flags are all handed to the shared deduction routine.
                bDeductTareWeight = modCommonFunctions.DeductTareWeightFromWasteQty(dStorageUnitTareQty,
                                                                              sStorageUnitTareUOM,
                                                                              dQuantityInTransUOM,
                                                                              dQuantityInTransUOMAdjusted,
                                                                              sTransUOM,
                                                                              bWeightIsOK,
                                                                              bDisplayErrors
                                                                       )

                ' Both conditions are checked after the call. A false weight flag fails the method
                ' even when the deduction itself returned True.
                If (Not bWeightIsOK) Or (Not bDeductTareWeight) Then
                    Dim sClientMessageText As String = ""
                    Dim sClientMessageType As String = ""
                    mRetVal.r = FENDELIOHazCommonFunctions.Get_Message_Attributes(sClientMessageType, sClientMessageText)
                    sLogData = sClientMessageType.Trim() + ", " + sClientMessageText
                    Return False
                Else
                    Return True

                End If
            End If
        End If

    End Function

End Class
