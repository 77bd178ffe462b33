' Checks the shared installation code id against InstallationCode2, and sets id to
' InstallationCode2 first when id is blank. It then validates id through
' FENDELIOWebCommonFunctions.ValidateInstallationCode and stores the result in InstallationCode.
' Each failure writes a resource message to sLogData and to the log, then returns Invalid.
Imports HazMat.Utils
Imports HazMatDLL.FENDELIOModelClass
Imports HazMatDLL.My.Resources

Public Class cCommon

    Public Shared Function FENDELIOControllerInitialialisation(ByRef sLogData As String) As cRetval

        If id.Trim = "" Then
            id = InstallationCode2
        End If

        If id.Trim <> InstallationCode2.Trim Then
            sLogData = ResourcesNew.ERROR_Installation_Code_Passed_Does_not_Match_User_Installation_Code
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
            Return New cRetval(eRetval.Invalid)
        End If

        ' This line is reached only after id has matched InstallationCode2, so it fires only when
        ' both are blank.
        If id.Trim = "" Then
            sLogData = ResourcesNew.ERROR_Installation_Code_Error_Cannot_be_Empty
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
            Return New cRetval(eRetval.Invalid)
        End If

        InstallationCode = ""
        InstallationCode = FENDELIOWebCommonFunctions.ValidateInstallationCode(id)

        ' A validation result of ERROR in any letter case, or a blank result, counts as a failure.
        If InstallationCode.Trim.ToUpper = "ERROR" Or InstallationCode.Trim.Length = 0 Then
            sLogData = ResourcesNew.ERROR_Installation_Code_Error_Failed_Initial_Validation_Checks
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
            Return New cRetval(eRetval.Invalid)
        End If

        Return New cRetval(eRetval.Valid)
    End Function

End Class
