' Reads storage unit type records and single columns through IMECdb queries, fetches a unit type
' object asynchronously from an injected store, and inserts new unit types. Each lookup reports
' its outcome as a cRetval (Valid, Invalid when the type is absent or a required value is blank,
' Error when a query fails), and fills ByRef outputs. The ByUnit helpers first resolve a unit's
' type through cUnit and then delegate to the type-level lookups. GetFormat layers a fallback on
' GetStringField by consulting system parameters when the type's own label format is blank.
Option Compare Text
Imports HazMat.DataStore.Abstractions
Imports Xamarin.Forms
Imports HazMat.DataObjects
Imports HazMatDLL.SubRoutines
Public Class cUnitTypes
    Private Const BaseTable As String = "HZP_Storage_Unit_Types"
    ''' <summary>
    ''' Resolved once through the Xamarin.Forms DependencyService when the class is first used, and
    ''' shared by every call to GetContainerTypeObject.
    ''' </summary>
    Private Shared storeManager As IStoreManager = DependencyService.[Get](Of IStoreManager)()
    ''' <summary>
    ''' Shared across all calls; GetContainerTypeObject overwrites it on each failure path before
    ''' building its result.
    ''' </summary>
    Private Shared msg As String = ""

    ''' <summary>
    ''' GetField passes a member's name via ToString as the column to select, so each name must
    ''' match a column of the table exactly.
    ''' </summary>
    Public Enum eHZT_Storage_Unit_Types
        HZ_UnitType
        HZ_Description
        HZ_Tare
        HZ_TareUOM
        HZ_NamePrefix
        HZ_NextUnitLength
        HZ_CleaningNeeded
        HZ_SplitByCreate
        HZ_ShippingDescription
        HZ_LabSmallCode
        HZ_IsLabPack
        HZ_ManifestUnitTypeCode
        HZ_InternalFormatName
        HZ_ExternalFormatName
        HZ_QuantityofLabels
        HZ_DefaultDays
        HZ_DomesticWaste
        HZ_PercentLoadLimit
        HZ_ControlledUnit
        HZ_PermanentUnit
        HZ_DefaultStatus
        HZ_CubicSpace
        HZ_ComplainceTank
        HZ_MaxTrackedItems
        HZ_MaxQty
        HZ_ExclusionList
        HZ_IsOverPack
    End Enum

    ''' <summary>
    ''' Both constructors bind the field list to the storage unit types table, so callers only pick
    ''' the enum members.
    ''' </summary>
    Public Class cFieldList
        Inherits cFieldList(Of eHZT_Storage_Unit_Types)

        Public Sub New()
            MyBase.New(BaseTable)
        End Sub

        Public Sub New(ByVal ParamArray Fields As eHZT_Storage_Unit_Types())
            MyBase.New(BaseTable, Fields)
        End Sub
    End Class

    ''' <summary>
    ''' Row is assigned only on Valid; on Error or Invalid it keeps whatever the caller passed in.
    ''' When the query returns several rows, the first is used.
    ''' </summary>
    Public Shared Function GetRow(ByVal StorageUnitType As String, ByRef Row As HZP_Storage_Unit_Types, Optional ByVal FieldList As cFieldList = Nothing) As cRetval
        If FieldList Is Nothing Then FieldList = New cFieldList()
        Dim StorageUnitTypesList As List(Of HZP_Storage_Unit_Types) = Nothing
        If Not IMECdb.ExecuteQuery(Of HZP_Storage_Unit_Types)(SQLs.Query.StorageUnitType_SelectField(FieldList.List(True), StorageUnitType), StorageUnitTypesList, "U") Then Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Looking_up_Storage_Unit_Type, StorageUnitType))
        If StorageUnitTypesList.Count = 0 Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Storage_Unit_Type_Does_not_Exist, StorageUnitType))
        Row = StorageUnitTypesList(0)
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' A scalar result of Nothing means no row matched, which is reported as Invalid rather than
    ''' Error.
    ''' </summary>
    Public Shared Function Exists(ByVal StorageUnitType As String) As cRetval
        Dim value As Object = Nothing
        If Not IMECdb.ExecuteScalar(Of HZP_Storage_Unit_Types)(SQLs.Query.StorageUnitType_SelectUnitType(StorageUnitType), value, "U") Then Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Verifying_Storage_Unit_Exists, StorageUnitType))
        If value Is Nothing Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Storage_Unit_Type_Does_not_Exist, StorageUnitType))
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' A Nothing from GetField becomes "", so callers cannot tell a null column from an empty one.
    ''' Value is left untouched when GetField fails.
    ''' </summary>
    Public Shared Function GetStringField(ByVal UnitType As String, ByVal Field As eHZT_Storage_Unit_Types, ByRef Value As String) As cRetval
        Dim sValue As Object = Nothing
        mRetVal.r = GetField(UnitType, Field, sValue)
        If Not mRetVal.r.IsValid Then Return mRetVal.r
        If sValue Is Nothing Then sValue = ""
        Value = sValue.ToString
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Resolves the unit's HZ_UnitType first, then reads the requested column of that type, so a
    ''' failure in either step is returned as is.
    ''' </summary>
    Public Shared Function GetStringFieldByUnit(ByVal Unit As String, ByVal Field As eHZT_Storage_Unit_Types, ByRef Value As String) As cRetval
        Dim ut As String = ""
        mRetVal.r = cUnit.GetStringField(Unit, cUnit.eHZT_Storage_Units.HZ_UnitType, ut, SQLs.eStorageUnits.HZP_Storage_Units)
        If Not mRetVal.r.IsValid Then Return mRetVal.r
        Return GetStringField(ut, Field, Value)
    End Function

    ''' <summary>
    ''' Same two-step path as GetStringFieldByUnit, ending in GetRow with the caller's field list.
    ''' </summary>
    Public Shared Function GetRowByUnit(ByVal Unit As String, ByRef Row As HZP_Storage_Unit_Types, Optional ByVal FieldList As cFieldList = Nothing) As cRetval
        Dim ut As String = ""
        mRetVal.r = cUnit.GetStringField(Unit, cUnit.eHZT_Storage_Units.HZ_UnitType, ut, SQLs.eStorageUnits.HZP_Storage_Units)
        If Not mRetVal.r.IsValid Then Return mRetVal.r
        Return GetRow(ut, Row, FieldList)
    End Function

    ''' <summary>
    ''' The first query fills Value, but Nothing there is ambiguous between a null column and a
    ''' missing type. The second query reads HZ_UnitType for the same key to decide: Nothing there
    ''' means the type does not exist and gives Invalid. Value is already assigned when Invalid is
    ''' returned.
    ''' </summary>
    Public Shared Function GetField(ByVal UnitType As String, ByVal Field As eHZT_Storage_Unit_Types, ByRef Value As Object) As cRetval
        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.StorageUnitType_SelectField(Field.ToString, UnitType), Value, "U") Then Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Storage_Unit_Type_Field, Field.ToString))
        Dim t As Object = ""
        ' This query's failure message still names the requested field, not HZ_UnitType.
        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.StorageUnitType_SelectField(eHZT_Storage_Unit_Types.HZ_UnitType.ToString, UnitType), t, "U") Then Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Storage_Unit_Type_Field, Field.ToString))
        If t Is Nothing Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Storage_Unit_Type_Does_not_Exist, UnitType))
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Chooses the internal or external format column by IOrE. Any value other than Internal takes
    ''' the external path.
    ''' </summary>
    Public Shared Function GetFormat(ByVal UnitType As String, ByVal IOrE As cEnums.eIntExt, ByRef LabelFormat As String) As cRetval
        If IOrE = cEnums.eIntExt.Internal Then
            mRetVal.r = GetStringField(UnitType, eHZT_Storage_Unit_Types.HZ_InternalFormatName, LabelFormat)
        Else
            mRetVal.r = GetStringField(UnitType, eHZT_Storage_Unit_Types.HZ_ExternalFormatName, LabelFormat)
        End If
        If Not mRetVal.r.IsValid Then Return mRetVal.r
        ' Under Option Compare Text this is a plain string test, so a value made only of spaces
        ' counts as set and is returned.
        If LabelFormat <> "" Then Return New cRetval(eRetval.Valid)
        '*** Get the System Level default for either Internal/External for both PackageTypes and the Stores Table ***
        If IOrE = cEnums.eIntExt.Internal Then
            mRetVal.r = cSysParams.GetStringField(cSysParams.eField.HZ_DefaultInternalFormat, LabelFormat)
        Else
            mRetVal.r = cSysParams.GetStringField(cSysParams.eField.HZ_DefaultExternalFormat, LabelFormat)
        End If
        If Not mRetVal.r.IsValid Then Return mRetVal.r
        '*** Is the default label format also blank? ***
        If LabelFormat = "" Then
            ' The trailing space keeps the word separate from the following text when it is
            ' inserted into the resource message.
            Dim IntExtText As String = If(IOrE = cEnums.eIntExt.Internal, "Internal ", "External ").ToString
            ' The third argument records the unit type and the numeric IOrE value alongside the
            ' message.
            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Default_Label_not_set_in_System_Parameters, IntExtText), "UnitType=" & UnitType & " IOrE=" & CInt(IOrE).ToString)
        End If
        '*** This should be set by the function ***
        Return New cRetval(eRetval.Valid)
    End Function

#Region "** Server Calls **"

    ''' <summary>
    ''' Never throws for store failures. A blank or whitespace ID gives Error without calling the
    ''' store, a Nothing result gives Invalid, and any exception gives Error carrying its message.
    ''' The response always has RetVal set.
    ''' </summary>
    Public Shared Async Function GetContainerTypeObject(ContainerTypeID As String) As Task(Of HZ5010.ResponseMessage)
        Dim response As New HZ5010.ResponseMessage()
        If String.IsNullOrWhiteSpace(ContainerTypeID) Then
            msg = "Cannot retrieve the [Container Type Object] as no Container Type ID value has been specified."
            response.RetVal = New cRetval(eRetval.Error, msg)
            Return response
        End If

        Try
            ' The awaited store result is placed on the response before it is checked, so an
            ' Invalid response carries Nothing here.
            response.HZP_Storage_Unit_Types = Await storeManager.StorageUnitTypeStore.GetUnitTypeByUnitTypeID(ContainerTypeID)
            If response.HZP_Storage_Unit_Types Is Nothing Then
                msg = $"No Container Type was found for the Container Type ID ({ContainerTypeID})."
                response.RetVal = New cRetval(eRetval.Invalid, msg)
                Return response
            End If
            response.RetVal = New cRetval(eRetval.Valid)
            Return response
        Catch ex As Exception
            msg = "Exception within [cUnitTypes.GetContainerTypeObject()]. Ex = " & ex.Message
            response.RetVal = New cRetval(eRetval.Error, msg)
            Return response
        End Try
    End Function

#End Region


    ''' <summary>
    ''' All values are passed as strings, and the optional ones default to "". A False result from
    ''' the insert becomes Error, tagged with this class and method name for location.
    ''' </summary>
    Public Shared Async Function CreateUnitType(HZ_UnitType As String, HZ_Description As String, HZ_Tare As String, HZ_TareUOM As String, HZ_NamePrefix As String, HZ_NextUnitLength As String, HZ_CleaningNeeded As String, HZ_SplitByCreate As String, Optional HZ_ShippingDescription As String = "", Optional HZ_LabSmallCode As String = "", Optional HZ_ManifestUnitTypeCode As String = "", Optional HZ_InternalFormatName As String = "", Optional HZ_ExternalFormatName As String = "", Optional HZ_QuantityofLabels As String = "", Optional HZ_DefaultDays As String = "", Optional HZ_DomesticWaste As String = "", Optional HZ_PercentLoadLimit As String = "", Optional HZ_ControlledUnit As String = "", Optional HZ_PermanentUnit As String = "", Optional HZ_DefaultStatus As String = "") As Task(Of cRetval)

        If Not Await SQLs.Insert.StorageUnitType_Insert(HZ_UnitType, HZ_Description, HZ_Tare, HZ_TareUOM, HZ_NamePrefix, HZ_NextUnitLength, HZ_CleaningNeeded, HZ_SplitByCreate, HZ_ShippingDescription, HZ_LabSmallCode, HZ_ManifestUnitTypeCode, HZ_InternalFormatName, HZ_ExternalFormatName, HZ_QuantityofLabels, HZ_DefaultDays, HZ_DomesticWaste, HZ_PercentLoadLimit, HZ_ControlledUnit, HZ_PermanentUnit, HZ_DefaultStatus) Then
            Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_Inserting_Storage_Unit_Type_Record, NameOf(cUnitTypes) & "\" & NameOf(CreateUnitType))
        End If

        Return New cRetval(eRetval.Valid)

    End Function

End Class
