' Looks up the factor for converting a quantity from one unit of measure to another. The method
' sets the shared controller fields on FENDELIOModelClass, runs the common controller
' initialisation, rejects blank unit codes, and then asks
' modCommonFuncs.UOM_Can1stUOMbeConvertedTo2ndUOM for the factor. The factor comes back through
' the ByRef dUOMConversionFactorToUse, and the Boolean result says whether it may be used.
Imports HazMat.DataObjects

Public Class Converting_UOM

    Public Function GetConverting_UOM(ByRef sLogData As String, _
                ByVal s1stUOM As String, _
                ByVal s2ndUOM As String, _
                ByRef dUOMConversionFactorToUse As Decimal _
                ) As Boolean

        sLogData = ""
        Dim iLogType As Integer = 0

        'Set ModelClass.LogController
        FENDELIOModelClass.LogController = "Converting_UOM"
        'Set ModelClass.ControllerMethod
        FENDELIOModelClass.ControllerMethod = "GET"
        'Call Standard Controller initialisation procedures
        mRetVal.r = cCommon.FENDELIOControllerInitialialisation(sLogData)
        ' An initialisation failure is logged as type 1 when the result is an error and as type 2
        ' otherwise. The logged text is whatever the initialisation wrote into sLogData.
        If Not mRetVal.r.IsValid() Then
            'Initialisation failure
            If mRetVal.r.IsError() Then iLogType = 1 Else iLogType = 2
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, iLogType)
            Return False
        ElseIf s1stUOM Is Nothing OrElse s1stUOM.Trim() = "" Then
            sLogData = "Require 1stUOM to proceed"
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
            Return False
        ElseIf s2ndUOM Is Nothing OrElse s2ndUOM.Trim() = "" Then
            sLogData = "Require 2ndUOM to proceed"
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
            Return False
        Else
            ' The factor is only cleared after both codes pass, so an early return leaves the
            ' caller's value untouched.
            dUOMConversionFactorToUse = 0
            ' Do validations
            Dim bConvert As Boolean

            bConvert = False

            ' All three parts must hold for success. For example, a True call that brings back a
            ' factor of 0 still ends in False.
            If modCommonFuncs.UOM_Can1stUOMbeConvertedTo2ndUOM(s1stUOM,
                                                          s2ndUOM,
                                                          dUOMConversionFactorToUse,
                                                          bConvert
                                                    ) _
                    And bConvert _
                    And dUOMConversionFactorToUse <> 0 Then ' to ensure that the returned data is valid
                Return True
            Else
                ' This failure is not logged. sLogData takes the message from mRetVal.r, which
                ' here still holds the initialisation result, or an empty string when that message
                ' is blank.
                If mRetVal.r.Message Is Nothing OrElse mRetVal.r.Message.Trim() = "" Then
                    sLogData = ""
                Else
                    sLogData = mRetVal.r.Message
                End If
                Return False
            End If
        End If

    End Function

End Class
