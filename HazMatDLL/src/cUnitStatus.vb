Public Class cUnitStatus
    ''' <summary>
    ''' Member names are passed by ToString as column names, so renaming a member changes the column
    ''' that is read.
    ''' </summary>
    Public Enum eHZT_Storage_Unit_Status
        HZ_UnitStatus
        HZ_Description
        HZ_InternalAllowed ' Y = Yes, N = No
        HZ_ExternalAllowed ' Y = Yes, N = No 
        HZ_ExternalUseWarning ' Y = Yes, N = No
        HZ_WarningText
        HZ_DefaultShippedStatus
    End Enum
    ''' <summary>
    ''' Value is filled by the first query even when the result is Invalid.
    ''' </summary>
    Public Shared Function GetFieldByUnit(ByVal UnitID As String, ByVal Field As eHZT_Storage_Unit_Status, ByRef Value As Object) As cRetval
        ' <<<<<<<<<< Valid SP Wrapper
        '----------------------------------------------------------------
        'Desc:      Retrieves the specified <Field> from the 
        '           <HZT_Storage_Unit_Status>-HZP- table for the
        '           storage unit <UnitID>.
        'Notes:
        'Parms:     UnitID = Unit ID to return value for.
        '           Field = Desired Status Field Name.
        '           Value = Unit Status Field Value
        'Returns:   Standard Return Value.
        '----------------------------------------------------------------

        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.StorageUnitStatus_SelectFieldByUnit(Field.ToString, UnitID), Value, "U") Then
            Return New cRetval(eRetval.Error, _
            String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Unit_Status_Field, _
            Field.ToString))
        End If

        Dim MasterHazardousStatus As Object = ""
        ' The unit's own HZ_UnitStatus is read separately so that Invalid means the status is not
        ' set for the unit, while Error means a query failed. The callers below treat Invalid as
        ' "allowed", so this split decides the outcome.
        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.StorageUnitStatus_SelectFieldByUnit( _
            eHZT_Storage_Unit_Status.HZ_UnitStatus.ToString, UnitID), MasterHazardousStatus, "U") Then
            Return New cRetval(eRetval.Error, _
            String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Unit_Status_Field, _
            Field.ToString))
        End If

        If MasterHazardousStatus Is Nothing Then
            Return New cRetval(eRetval.Invalid, _
                   String.Format(My.Resources.ResourcesNew.ERROR_Status_Not_Set_for_Storage_Unit, _
                                 UnitID))
        End If

        Return New cRetval(eRetval.Valid)

    End Function
    Public Shared Function GetStringFieldByUnit(ByVal UnitID As String, ByVal Field As eHZT_Storage_Unit_Status, ByRef Value As String) As cRetval
        ' <<<<<<<<<< Valid SP Wrapper

        Dim oValue As Object = Nothing
        mRetVal.r = GetFieldByUnit(UnitID, Field, oValue)
        If Not mRetVal.r.IsValid Then
            Return mRetVal.r
        End If

        ' A null field becomes "", so callers can call Trim on Value without a null check.
        If oValue Is Nothing Then
            oValue = ""
        End If

        Value = oValue.ToString.ToString()

        Return New cRetval(eRetval.Valid)
    End Function
    Public Shared Function IsExternalUseAllowedForUnit(ByVal Unit As String) As cRetval
        ' <<<<<<<<<< Valid SP Wrapper

        ' --------------- Initialize Variables --------------
        Unit = Unit.ToUpper.Trim()
        '-----------------------------------------------------

        ' Default ExternalAllowed Value is to n/a - that is, we are defaulting to Just Checking the Base Status and if that is 
        ' hazardous, returning an invalid error message.
        Dim ExternalAllowed As String = Nothing

        mRetVal.r = GetStringFieldByUnit(Unit, eHZT_Storage_Unit_Status.HZ_ExternalAllowed, ExternalAllowed)
        If mRetVal.r.IsError Then
            Return mRetVal.r
        End If

        ' Invalid only comes from the unset-status check, so a unit with no status passes the
        ' check.
        If mRetVal.r.IsInvalid Then
            Return New cRetval(eRetval.Valid) ' Nothing was specified in this field, so assume everything is Ok with the unit status
        End If

        ' Only an explicit "N" blocks use, in any case and with any padding. "Y", an empty value
        ' or any other text allows it.
        If ExternalAllowed.Trim.ToUpper = "N" Then

            Dim MasterHazardousStatus As String = Nothing
            ' The status quoted in the message comes from the unit's HZP_Storage_Units record, not
            ' the status table. A failure there is returned as it stands.
            mRetVal.r = cUnit.GetStringField(Unit, _
                   cUnit.eHZT_Storage_Units.HZ_UnitStatus, _
                   MasterHazardousStatus, SQLs.eStorageUnits.HZP_Storage_Units)

            If Not mRetVal.r.IsValid Then
                Return mRetVal.r
            End If

            Return New cRetval(eRetval.Invalid, _
                   String.Format(My.Resources.ResourcesNew.ERROR_Unit_Status_Does_not_Allow_External_Use, _
                                 Unit, MasterHazardousStatus))

        End If


        Return New cRetval(eRetval.Valid)

    End Function
    ''' <summary>
    ''' This mirrors IsExternalUseAllowedForUnit, but uses HZ_InternalAllowed and the internal-use
    ''' message.
    ''' </summary>
    Public Shared Function IsInternalUseAllowedForUnit(ByVal Unit As String) As cRetval
        ' <<<<<<<<<< Valid SP Wrapper

        ' --------------- Initialize Variables --------------
        Unit = Unit.ToUpper.Trim()
        '-----------------------------------------------------

        ' Default InternalAllowed Value is to n/a - that is, we are defaulting to Just Checking the Base Status and if that is 
        ' hazardous, returning an invalid error message.
        Dim InternalAllowed As String = Nothing
        mRetVal.r = GetStringFieldByUnit(Unit, eHZT_Storage_Unit_Status.HZ_InternalAllowed, InternalAllowed)
        If mRetVal.r.IsError Then
            Return mRetVal.r
        End If

        If mRetVal.r.IsInvalid Then
            Return New cRetval(eRetval.Valid) ' Nothing was specified in this field, so assume everything is Ok with the unit status
        End If

        If InternalAllowed.Trim.ToUpper = "N" Then
            Dim MasterHazardousStatus As String = Nothing
            mRetVal.r = cUnit.GetStringField(Unit, _
                   cUnit.eHZT_Storage_Units.HZ_UnitStatus, _
                   MasterHazardousStatus, SQLs.eStorageUnits.HZP_Storage_Units)

            If Not mRetVal.r.IsValid Then
                Return mRetVal.r
            End If
            Return New cRetval(eRetval.Invalid, _
                   String.Format(My.Resources.ResourcesNew.ERROR_Unit_Status_Does_not_Allow_Internal_Use, _
                                 Unit, MasterHazardousStatus))

        End If


        Return New cRetval(eRetval.Valid)

    End Function
End Class
