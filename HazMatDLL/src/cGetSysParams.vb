''' <summary>
''' Loads the system-parameter row keyed '1' and copies two of its fields into the caller's object,
''' returning Valid only when that succeeds.
''' </summary>
Public Class cGetSysParams
    Public Shared Function HZ_GetSysParamsValues(ByRef HZT_SysParams As HazMat.DataObjects.HZT_SysParams) As cRetval


        Dim oSysParams As New List(Of HazMat.DataObjects.HZT_SysParams)
        Dim Query As String = "SELECT * FROM HZT_SysParams Where HZ_SysParamsKey = '1'"
        Dim Params As List(Of HazMat.DataObjects.HZT_SysParams) = Nothing
        Dim ReturnFields As String = Nothing


        ' The query outcome is kept in mRetVal.r, overwriting its previous value.
        mRetVal.r = FENDELIOHazCommonFunctions.FENDELIOExecuteQuery(Of HazMat.DataObjects.HZT_SysParams)(Query, _
                                             oSysParams, _
                                             Params, _
                                             ReturnFields, _
                                             "U")


        ' Proceeds only with exactly one row; zero rows, duplicate rows or a failed query all fall
        ' through to Invalid.
        If mRetVal.r.IsValid And oSysParams.Count = 1 Then
            Try
                ' Only the key and percentage UOM are copied, trimmed; other fields of the
                ' caller's object keep their values. Any exception here, such as a Nothing field
                ' value or a Nothing caller object, is swallowed and ends in the Invalid return
                ' below.
                HZT_SysParams.HZ_SysParamsKey = oSysParams(0).HZ_SysParamsKey.ToString.Trim
                HZT_SysParams.HZ_PercentageUOM = oSysParams(0).HZ_PercentageUOM.ToString.Trim
                Return New cRetval(eRetval.Valid)
            Catch
            End Try
        End If


        Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_Unable_to_Retrieve_System_Parameters_Information)

    End Function
End Class
