' Reads system parameter fields and turns them into strings, Y/N flags and label format checks.
' Every reader ends in GetField, which serves a few fields from the cached row when one is held
' and otherwise queries the parameters table for the named column and uses its first row. The
' string readers turn a missing value into an empty string and report read errors by sending an
' ERROR message through the Xamarin MessagingCenter, so the flag helpers build on them with no
' error handling of their own.
Imports HazMat.DataObjects
Imports HazMat.Utils
Imports HazMat.Utils.Helpers.Globals
Imports Xamarin.Forms

Public Class cSysParams

    ''' <summary>
    ''' Overwritten by every GetStringField and GetFormat call, so it only reflects the most recent
    ''' read by any caller.
    ''' </summary>
    Private Shared RetVal As cRetval
    ''' <summary>
    ''' When set, GetField answers from this row instead of querying; when Nothing, each call goes
    ''' to the database.
    ''' </summary>
    Private Shared drSysParams As HZT_SysParams = Nothing

    ''' <summary>
    ''' Member names are sent to the query builder as column names through ToString, but GetField
    ''' maps only eight of them to values and returns an error for the rest.
    ''' </summary>
    Public Enum eField As Integer
        HZ_SysParamsKey
        HZ_InstallationName
        HZ_InstallationPath
        HZ_InstallationDate
        HZ_InstallationDataBaseRev
        HZ_PanelTimeout
        HZ_AuditOutput
        HZ_TimeoutIdentityEntry
        HZ_TransidentityEntry
        HZ_DataIDType
        HZ_DefaultExternalFormat
        HZ_DefaultInternalFormat
        HZ_ProductPath
        HZ_ProductTableName
        HZ_ProductFieldName
        HZ_ProductFieldDesc
        HZ_ProductFieldUOM
        HZ_OrderPath
        HZ_OrderTableName
        HZ_OrderFieldNumber
        HZ_OrderFieldLot
        HZ_APITrackingID
        HZ_APIMoveCombine
        HZ_APIShip
        HZ_CombineWeightTolerance
        HZ_TFNTemplate
        HZ_DefaultNotifier
        HZ_LoadPlanWidth
        HZ_LoadPlanLength
        HZ_ShippingTemplatePath
        HZ_ShippingDocumentPath
        HZ_CostComparisonPercent
        HZ_CurrentCostingYear
        HZ_DefaultSite
        HZ_DefaultZone
        HZ_MetricTonnesUOM
        HZ_KgUOM
        HZ_PercentageUOM
        HZ_ReportingUOM
        HZ_DefalutLicExpiryDays 'Default Licence Expiry days
        HZ_SplitPercentIgnore
        HZ_ConMachineName
        HZ_ConDataBaseName
        HZ_ConAppendName
        HZ_eMail
        HZ_eMailSenderName
        HZ_eMailServerName
        HZ_eMailSenderUserid
        HZ_eMailSenderPwd
        HZ_DefaultLicDayCode
        HZ_DefaultLicQtyCode
        HZ_DefaultLabSmallQty
        HZ_CountryCode
        HZ_USInstallation
        HZ_UKInstallation
        HZ_IEInstallation
        HZ_HazOnlyOverride
        HZ_DefaultMenu
        HZ_BudgetLevel
        HZ_DeviceMessageInterval
        HZ_YearStartDate
        HZ_DefaultAgeMethod
        HZ_PreWastePrefix
        HZ_NoOfflineIDsToAllocate
        HZ_CommonDatabase
        HZ_InstallationDataBaseType
        HZ_ReportServer
        HZ_MinPwdlength
        HZ_PwdUpper
        HZ_PwdLower
        HZ_PwdSpecial
        HZ_PwdDays
        HZ_PwdHistory
        HZ_ModelInstallation
        HZ_ManuallyClassifyMixedWasteUnits_YN
    End Enum

    Public Shared Function GetField(FieldName As eField, ByRef Value As Object) As cRetval
        Try
            ' With a cached row only the five fields below are answered; any other field returns
            ' Not Supported here, including ones the query path would answer, such as the label
            ' formats. An exception in this block is swallowed and the query path runs instead.
            If drSysParams IsNot Nothing Then
                If FieldName = eField.HZ_PreWastePrefix Then
                    Value = drSysParams.HZ_PreWastePrefix
                    Return New cRetval(eRetval.Valid)
                ElseIf FieldName = eField.HZ_PercentageUOM Then
                    Value = drSysParams.HZ_PercentageUOM
                    Return New cRetval(eRetval.Valid)
                ElseIf FieldName = eField.HZ_USInstallation Then
                    Value = drSysParams.HZ_USInstallation
                    Return New cRetval(eRetval.Valid)
                ElseIf FieldName = eField.HZ_IEInstallation Then
                    Value = drSysParams.HZ_IEInstallation
                    Return New cRetval(eRetval.Valid)
                ElseIf FieldName = eField.HZ_UKInstallation Then
                    Value = drSysParams.HZ_UKInstallation
                    Return New cRetval(eRetval.Valid)
                Else
                    Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_Not_Supported)
                End If
            End If
        Catch ex As Exception
        End Try
        ' Only the first returned row is read, and an empty table is an error rather than a blank
        ' value.
        Dim dt As List(Of HZT_SysParams) = Nothing
        If Not IMECdb.ExecuteQuery(Of HZT_SysParams)(SQLs.Query.SysParams_SelectField(FieldName.ToString), dt, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_System_Parameters_Field, FieldName.ToString))
        ElseIf dt.Count = 0 Then
            Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_System_Parameters_Table_is_Empty)
        ElseIf FieldName = eField.HZ_PreWastePrefix Then
            Value = dt(0).HZ_PreWastePrefix
            Return New cRetval(eRetval.Valid)
        ElseIf FieldName = eField.HZ_PercentageUOM Then
            Value = dt(0).HZ_PercentageUOM
            Return New cRetval(eRetval.Valid)
        ElseIf FieldName = eField.HZ_USInstallation Then
            Value = dt(0).HZ_USInstallation
            Return New cRetval(eRetval.Valid)
        ElseIf FieldName = eField.HZ_IEInstallation Then
            Value = dt(0).HZ_IEInstallation
            Return New cRetval(eRetval.Valid)
        ElseIf FieldName = eField.HZ_UKInstallation Then
            Value = dt(0).HZ_UKInstallation
            Return New cRetval(eRetval.Valid)
        ElseIf FieldName = eField.HZ_DefaultExternalFormat Then
            Value = dt(0).HZ_DefaultExternalFormat
            Return New cRetval(eRetval.Valid)
        ElseIf FieldName = eField.HZ_DefaultInternalFormat Then
            Value = dt(0).HZ_DefaultInternalFormat
            Return New cRetval(eRetval.Valid)
        ElseIf FieldName = eField.HZ_ManuallyClassifyMixedWasteUnits_YN Then
            Value = dt(0).HZ_ManuallyClassifyMixedWasteUnits_YN
            Return New cRetval(eRetval.Valid)
        Else
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Not_System_Parameters_Field, FieldName.ToString))
        End If
    End Function

    ''' <summary>
    ''' On a failed read the error is broadcast with App as sender and Valid is still returned, so
    ''' callers learn of failures only through the message. A found value is trimmed; a missing
    ''' value leaves Value as it was passed in.
    ''' </summary>
    Public Shared Function GetStringField(FieldName As eField, ByRef Value As String) As cRetval
        Dim thisValue As Object = Nothing
        RetVal = GetField(FieldName, thisValue)
        If Not RetVal.IsValid Then MessagingCenter.Send(Of Application, String)(App, "ERROR", RetVal.Message)
        If thisValue Is Nothing OrElse thisValue Is vbNullChar OrElse thisValue Is Nothing Then
            thisValue = ""
        Else
            Value = thisValue.ToString().Trim()
        End If
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Returns the trimmed value, or an empty string when the field was missing or could not be
    ''' read.
    ''' </summary>
    Public Shared Function GetStringField(FieldName As eField) As String
        Dim thisValue As Object = Nothing
        RetVal = GetField(FieldName, thisValue)
        If RetVal.IsError() Then MessagingCenter.Send(Of Application, String)(App, "ERROR", RetVal.Message)
        If thisValue Is Nothing Then thisValue = ""
        Return thisValue.ToString().Trim()
    End Function

    Public Shared Function HZ_PercentageUOM() As String
        Return GetStringField(eField.HZ_PercentageUOM)
    End Function

    ''' <summary>
    ''' The flag compares the trimmed value with Y regardless of case: " y " becomes "Y" and gives
    ''' True, while "N", an empty field or a failed read gives False.
    ''' </summary>
    Public Shared Function HZ_USInstallation() As Boolean
        Return GetStringField(eField.HZ_USInstallation).ToUpper() = "Y"
    End Function

    Public Shared Function HZ_IEInstallation() As Boolean
        Return GetStringField(eField.HZ_IEInstallation).ToUpper() = "Y"
    End Function

    Public Shared Function HZ_UKInstallation() As Boolean
        Return GetStringField(eField.HZ_UKInstallation).ToUpper() = "Y"
    End Function

    Public Shared Function ManuallyClassifyMixedWasteUnits() As Boolean
        Return GetStringField(eField.HZ_ManuallyClassifyMixedWasteUnits_YN).ToUpper() = "Y"
    End Function

    ''' <summary>
    ''' IOrE picks the internal or external default label format column, and any value other than
    ''' Internal selects the external one. The value is written into LabelFormat through
    ''' GetStringField, and a blank result becomes an Invalid result whose message names the format
    ''' kind, for example "Internal ".
    ''' </summary>
    Public Shared Function GetFormat(IOrE As cEnums.eIntExt, ByRef LabelFormat As String) As cRetval

        If (IOrE = cEnums.eIntExt.Internal) Then
            RetVal = GetStringField(eField.HZ_DefaultInternalFormat, LabelFormat)
        Else
            RetVal = GetStringField(eField.HZ_DefaultExternalFormat, LabelFormat)
        End If
        If RetVal.IsError() Then Return RetVal

        If LabelFormat = "" Then
            Dim IorE_Text As String = (If(IOrE = cEnums.eIntExt.Internal, "Internal ", "External ")).ToString()
            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Default_Label_Format_not_set_in_System_Parameters, IorE_Text))
        Else
            Return New cRetval(eRetval.Valid)
        End If
    End Function

End Class
