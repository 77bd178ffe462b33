' Reads the waste master table: single field values by waste code, filtered row lists, single rows
' and the age method of a waste stream. GetStringField relies on GetField, which runs one scalar
' query for the requested column and a second for the key column, so that a missing record can be
' told apart from a null field. IsAgeMethodByUnit uses the result kind as its answer and falls
' back to a system parameter when the waste has no method of its own. Option Compare Text makes
' the = comparisons here case-insensitive.
Option Compare Text

Imports System
Imports HazMat.DataObjects

Public Class cWasteMaster

	Private Const BaseTable As String = "HZP_Waste_Master"
	Private Const KeyField As eWasteMasterField = eWasteMasterField.HZ_Waste
	Private Const ItemDesc As String = "Waste Stream"
	Private Const ItemDescPlural As String = "Waste Stream"

	Private Shared sSQL As String = ""

#Region " Field Enums "


	Public Enum eWasteMasterField
		HZ_InstallationCode
		HZ_Waste
		HZ_Description
		HZ_Generated
		HZ_UNNumberArray
		HZ_ShippingName
		HZ_EWCCode
		HZ_IsHazardous
		HZ_IsUniversal
		HZ_NonRCRA
		HZ_UOM
		HZ_DefaultUOM
		HZ_SecondaryUOM
		HZ_ConvFactor
		HZ_OECDClassification
		HZ_OECDNumber
		HZ_PhysicalChar
		HZ_DefaultCost
		HZ_DefaultTechnology
		HZ_LicencedQtyCode
		HZ_LicencedDayCode
		HZ_IEWasteTag
		HZ_Concentration
		HZ_LabSmallCode
		HZ_LabSmallQty
		HZ_EntryNumber
		HZ_Phantom
		HZ_TrendCode
		HZ_ReferenceOnly
		HZ_HazardClass
		HZ_PackingGroup
		HZ_StateCode
		HZ_ContainerCode
		HZ_DefaultAgeMethod
		HZ_DRCode
		HZ_UsEpaFormCode
		HZ_UsEpaSourceCode
		HZ_UnitType
		HZ_InternalFormatName
		HZ_ExternalFormatName
		HZ_USDOTDescription
		HZ_USLDRNeeded
		HZ_WasherType
		HZ_WasteProfile
		HZ_WasteProfileParent
		HZ_Color
		HZ_GeneratedBy
		HZ_LastEvaluated
		HZ_CAS
		HZ_GuideNumber
		HZ_GenericWasteStream
		HZ_OtherInstructions
		HZ_USEPARQ
		HZ_USDOTRQ
		HZ_DefaultSite
		HZ_USEPARQReason
		HZ_StateWasteStream
		HZ_TechnicalDescription
		HZ_ContractorRef
		HZ_ProfileStatus
		HZ_ProfileAgreedDate
		HZ_ProfileContractor
		HZ_DefaultCarrier
		HZ_DefaultDisposer
		HZ_DefaultTSDF
		HZ_HCodeArray
		HZ_AlertGroup
		HZ_DateGenerationCeased
		HZ_MoveSignoffNeeded
		HZ_PhFrom
		HZ_PhTo
		HZ_Halogens
		HZ_FlashPointTemp
		HZ_FlashPointMethod
		HZ_BTUSPerUOM
		HZ_Seq
		HZ_RevenuePerUnit
		HZ_IsUnClassified_YN
		HZ_IsGeneratedInHouse_YN
		HZ_IsMixedWaste_YN
	End Enum

#End Region

#Region " Field Lists "

	Public Class HZT_Waste_MasterFieldList
		Inherits cFieldList(Of eWasteMasterField)

		Public Sub New()
			MyBase.New("HZP_Waste_Master")
		End Sub

	End Class

#End Region


	Public Shared Function GetStringField(ByVal Waste As String, _
																	 ByVal Field As eWasteMasterField, _
																	 ByRef Value As String) As cRetval

		Dim kvPair As Object = Nothing
		mRetVal.r = GetField(Waste, Field, kvPair)
		If Not mRetVal.r.IsValid Then
			Return mRetVal.r

		Else
			' A null field comes back as an empty string, so callers cannot tell an empty column
			' from a null one.
			If kvPair Is Nothing OrElse kvPair Is vbNullChar OrElse kvPair Is Nothing Then
				kvPair = ""

			End If

			Value = kvPair.ToString
			Return New cRetval(eRetval.Valid)

		End If

	End Function


	Private Shared Function GetField( _
		ByVal Waste As String, _
		ByVal Field As eWasteMasterField, _
		ByRef Value As Object) As cRetval

		' The requested column's value goes into Value straight away, even if the record check
		' below then reports the waste as missing.
		Dim success As Boolean = IMECdb.ExecuteScalar(Of String)(HazMatDLL.SQLs.Query.WasteCode_SelectField(Field.ToString, Waste), Value, "U")
		If success = False Then
			Return New cRetval(eRetval.Error, "Error retrieving Waste Master field " & Field.ToString & ".")

		Else
			Dim kvPair_Key As Object = ""
			' A null column and a missing record both leave the first result as Nothing, so the
			' key column is read as well. A Nothing key is treated as a missing waste (Invalid),
			' and anything else as found.
			success = IMECdb.ExecuteScalar(Of String)(HazMatDLL.SQLs.Query.WasteCode_SelectField(eWasteMasterField.HZ_Waste.ToString, Waste), kvPair_Key, "U")
			If success = False Then
				Return New cRetval(eRetval.Error, "Error retrieving Waste Master field " & Field.ToString & ".")

			ElseIf kvPair_Key Is Nothing Then
				Return New cRetval(eRetval.Invalid, "Waste " & Waste & " does not exist")

			Else
				Return New cRetval(eRetval.Valid)

			End If

		End If

	End Function


	Public Shared Function GetRows(ByRef dt As List(Of HZP_Waste_Master), _
								   Optional ByVal FieldList As HZT_Waste_MasterFieldList = Nothing, _
								   Optional ByVal WhereClause As String = "", _
								   Optional ByVal OrderByClause As String = "") As cRetval

		If FieldList Is Nothing Then
			FieldList = New HZT_Waste_MasterFieldList
		End If

		' The WHERE and ORDER BY text goes into the generated SELECT exactly as given, so callers
		' must supply complete, escaped clauses, as GetRow does.
		Dim success As Boolean = IMECdb.ExecuteQuery(Of HZP_Waste_Master)(HazMatDLL.SQLs.Query.Select(BaseTable, FieldList.List(True), WhereClause, OrderByClause, Nothing), dt, "U")
		If success = False Then
			Return New cRetval(eRetval.Error, "Error selecting Waste Stream.")

		ElseIf dt.Count = 0 Then
			' No matching rows is reported as Invalid rather than Error, so callers can treat it
			' as not found.
			Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_No_Applicable_ItemDescPlural_Found, ItemDescPlural))

		Else
			Return New cRetval(eRetval.Valid)

		End If

	End Function

	Public Shared Function GetRow(ByVal KeyValue As String, ByRef drEx As HZP_Waste_Master, Optional ByVal FieldList As HZT_Waste_MasterFieldList = Nothing) As cRetval

		Dim dt As List(Of HZP_Waste_Master) = Nothing
		' The key match is case-insensitive because UPPER is applied on both sides. Single quotes
		' are doubled so they stay inside the literal, and a Nothing key becomes an empty literal;
		' for example, AB'C becomes UPPER('AB''C').
		Dim WhereClause As String = "WHERE UPPER(" & eWasteMasterField.HZ_Waste.ToString & ")= UPPER('" & If(KeyValue, "").Replace("'", "''") & "')"

		mRetVal.r = cWasteMaster.GetRows(dt, FieldList, WhereClause)
		If mRetVal.r.IsInvalid Then
			Return New cRetval(eRetval.Invalid, "Waste Stream " & KeyValue & _
							   My.Resources.ResourcesNew.ERROR_Does_Not_Exist)

		ElseIf mRetVal.r.IsError Then
			Return mRetVal.r

		Else
			' The first matching row is returned. A Valid result from GetRows means the list holds
			' at least one row.
			drEx = CType(dt(0), HZP_Waste_Master)
			Return New cRetval(eRetval.Valid)

		End If

	End Function

	''' <summary>
	''' Answers through the result kind: Valid means the waste ages by unit and Invalid means by
	''' date. Error covers failed lookups and the case where no method is set at either level.
	''' </summary>
	Public Shared Function IsAgeMethodByUnit(ByVal WasteCode As String) As cRetval

		Dim dr As List(Of HZP_Waste_Master) = Nothing
		Dim result As Boolean

		'Try the HZT_Waste table first
		result = IMECdb.ExecuteQuery(Of HZP_Waste_Master)(HazMatDLL.SQLs.Query.WasteMaster_SelectField("HZ_DefaultAgeMethod", WasteCode), dr, "U")
		If result = False Then
			Return New cRetval(eRetval.Error, "Failed to determine Age Method, query failed.")

		ElseIf dr.Count = 0 Then
			'If we don't get a result from the HZT_Waste, there is something wrong
			Return New cRetval(eRetval.Error, String.Format("Age Method lookup failed: Waste {0} does not exist", WasteCode))

		ElseIf dr(0).HZ_DefaultAgeMethod Is Nothing OrElse dr(0).HZ_DefaultAgeMethod = vbNullString OrElse dr(0).HZ_DefaultAgeMethod = vbNullChar OrElse dr(0).HZ_DefaultAgeMethod = Nothing Then
			'Field is blank, take the default from SysParams
			Dim dt As List(Of HZT_SysParams) = Nothing
			' Comparing with Nothing under string rules treats an empty string like a null, so an
			' empty method on the waste also falls back to this parameter. For example, a blank
			' waste method with the parameter "0" gives Valid, and any other parameter value gives
			' Invalid.
			result = IMECdb.ExecuteQuery(Of HZT_SysParams)(HazMatDLL.SQLs.Query.SysParams_SelectField("HZ_DefaultAgeMethod"), dt, "U")
			If result = False Then
				Return New cRetval(eRetval.Error, "Failed to look up HZ_DefaultAgeMethod in HZT_Sysparams.")

			ElseIf dt.Count = 0 OrElse dt(0).HZ_DefaultAgeMethod Is Nothing OrElse dt(0).HZ_DefaultAgeMethod = vbNullString OrElse dt(0).HZ_DefaultAgeMethod = vbNullChar OrElse dt(0).HZ_DefaultAgeMethod = Nothing Then
				Return New cRetval(eRetval.Error, String.Format("Waste {0} has no age method set, and no default is set in SysParams", WasteCode))

			ElseIf dt(0).HZ_DefaultAgeMethod.ToString = "0" Then 'Sysparam set to unit based ages
				Return New cRetval(eRetval.Valid)

			Else 'Sysparam is not set to unit ages
				Return New cRetval(eRetval.Invalid)

			End If

		ElseIf dr(0).HZ_DefaultAgeMethod.ToString = "0" Then
			'Waste stream chosen is definitely using unit based ages
			Return New cRetval(eRetval.Valid)

		Else
			'Waste stream chosen is definitely using date based ages
			Return New cRetval(eRetval.Invalid)

		End If


	End Function


End Class
