' Converts quantities between units of measure using conversion factors read from the database,
' and sums quantities from a list of tracking rows into one target unit. Convert first checks
' through Exists that both units are known, then asks GetConversionFactor for a factor.
' GetConversionFactor tries the forward factor, then the inverted reverse factor, and refuses the
' percentage unit read from system parameters. ConvertToWasteMasterUOM and SumTable both route
' each quantity through Convert. Option Compare Text makes the plain = comparisons of unit codes
' in this file case-insensitive.
Option Compare Text

Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports HazMat.Utils.cStrUtils


Public Class cUOM

	''' <summary>
	''' Process-wide memory of the last chosen unit; when it is not empty, GetDefaultUOM returns it
	''' ahead of the installation default without checking that it exists.
	''' </summary>
	Public Shared LastSelectedUOM As String = ""

	''' <summary>
	''' Check whether a conversion factor can be found between 2 UOMs
	''' </summary>
	Public Shared Function GetConversionFactor(ByVal FromUOM As String, ByVal ToUOM As String, ByRef ConversionFactor As Decimal) As cRetval

		' Identical codes return factor 1 before the percentage check and the lookups, so even the
		' percentage unit converts to itself.
		If FromUOM.Trim.ToUpper = ToUOM.Trim.ToUpper Then
			ConversionFactor = 1
			Return New cRetval(eRetval.Valid)

		End If

		Dim PercentUOM As String
		Try
			PercentUOM = cSysParams.HZ_PercentageUOM
		Catch ex As Exception
			Return New cRetval(eRetval.Error, ex.Message)
		End Try
		'Conversion to or from PercentUOM is not possible
		If FromUOM.Trim = PercentUOM.Trim _
			OrElse ToUOM.Trim = PercentUOM.Trim _
			Then
			Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Could_Not_Convert_to_UOM_Percentage_UOM_Cannot_be_Converted, FromUOM, ToUOM))
		End If

		Dim sql As String
		Dim NewConvFact As Object = Nothing
		sql = HazMatDLL.SQLs.Query.UOM_CanOneUOMbeConvertedToAnotherUOM(FromUOM, ToUOM)
		' A failed command is an Error, while a command that succeeds but finds no factor leaves
		' NewConvFact as Nothing, which the next step treats as a reason to try the other
		' direction.
		Dim success As Boolean = IMECdb.ExecuteScalar(Of String)(sql, NewConvFact, "U")
		If success = False Then
			'Command failed
			Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_UOM_Conversion_Lookup_Failed)

		End If

		If NewConvFact Is Nothing Then
			'The opposite conversion may exist
			sql = HazMatDLL.SQLs.Query.UOM_CanOneUOMbeConvertedToAnotherUOM(ToUOM, FromUOM)
			success = IMECdb.ExecuteScalar(Of String)(sql, NewConvFact, "U")
			If success = False Then
				'Command failed
				Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_UOM_Conversion_Lookup_Failed)

			End If
			If Not NewConvFact Is Nothing Then
				' The reverse row holds the factor from ToUOM to FromUOM, so its reciprocal is
				' taken: a stored 4 gives 1 / 4 = 0.25. A stored 0 stays 0 to avoid division by
				' zero and is rejected below as a zero factor.
				Dim Temp As Decimal = Decimal.Parse(NewConvFact.ToString, System.Globalization.CultureInfo.InvariantCulture)
				If Temp <> 0 Then
					Temp = 1 / Temp
				End If
				NewConvFact = Temp
			End If

		End If


		' Nothing here means neither direction is defined. A zero factor is also refused, because
		' it would turn every quantity into 0.
		If NewConvFact Is Nothing Then
			'Conversion not possible
			Dim msg As String = String.Format(My.Resources.ResourcesNew.ERROR_Could_Not_Convert_UOM_Conversion_Factor_Not_Defined, FromUOM, ToUOM, "")
			Return New cRetval(eRetval.Invalid, msg, msg)

		ElseIf System.Convert.ToDecimal(NewConvFact, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
			'Conversion not possible (convfact cannot be 0)
			Dim msg As String = String.Format(My.Resources.ResourcesNew.ERROR_Could_Not_Convert_UOM_Conversion_Factor_Zero, FromUOM, ToUOM, "")
			Return New cRetval(eRetval.Invalid, msg, msg)

		End If

		' Forward values are parsed with the invariant culture, so a decimal point in the stored
		' value reads the same under any machine locale.
		ConversionFactor = System.Convert.ToDecimal(NewConvFact, System.Globalization.CultureInfo.InvariantCulture)
		Return New cRetval(eRetval.Valid)

	End Function
	''' <summary>
	''' Returns the Quantity and UOM in the new requested UOM of the same measurement amount
	''' </summary>
	Public Shared Function Convert(ByVal OriginalQty As Decimal, ByVal FromUOM As String, ByVal ToUOM As String, ByRef ConvertedQty As Decimal) As cRetval

		'Zero conversion
		If FromUOM.Trim = ToUOM.Trim Then
			' Equal codes, compared after trimming and without regard to case, copy the quantity
			' unchanged without confirming that the unit exists.
			ConvertedQty = OriginalQty
			Return New cRetval(eRetval.Valid)

		End If

		Dim ConvFact As Decimal

		'Check original UOM exists in HZT_UOMTypes
		mRetVal.r = Exists(FromUOM)
		' A failed lookup (Error) is passed back as is, while an unknown unit (Invalid) is
		' prefixed so the caller can tell which side failed.
		If mRetVal.r.IsError Then
			Return mRetVal.r

		ElseIf Not mRetVal.r.IsValid Then
			Return mRetVal.r.PrefixWith("Conversion failed, Invalid 'From UOM'.")

		End If

		'Check new UOM exists in HZT_UOMTypes
		mRetVal.r = Exists(ToUOM)
		If mRetVal.r.IsError Then
			Return mRetVal.r

		ElseIf Not mRetVal.r.IsValid Then
			Return mRetVal.r.PrefixWith("Conversion failed, Invalid 'To UOM'.")

		End If

		'Get conversion factor
		mRetVal.r = GetConversionFactor(FromUOM, ToUOM, ConvFact)
		If mRetVal.r.IsValid Then
			' For example, 5 with a factor of 0.25 gives 1.25. On any failure ConvertedQty keeps
			' whatever value the caller passed in.
			ConvertedQty = OriginalQty * ConvFact
			Return New cRetval(eRetval.Valid)

		Else
			Return mRetVal.r

		End If

	End Function

	''' <summary>
	''' Convert a Quantity from any UOM to the UOM held in the WasteMaster record of the specified waste
	''' </summary>
	Public Shared Function ConvertToWasteMasterUOM(ByVal OriginalQty As Decimal, ByVal FromUOM As String, ByVal WasteCode As String, ByRef ConvertedQty As Decimal) As cRetval

		Dim WasteMasterUOM As String = Nothing
		' The target unit is the HZ_UOM column of the waste's master row. A blank column arrives
		' as an empty string, which Convert rejects through Exists unless FromUOM is blank too.
		mRetVal.r = cWasteMaster.GetStringField(WasteCode, cWasteMaster.eWasteMasterField.HZ_UOM, WasteMasterUOM)
		If Not mRetVal.r.IsValid Then
			Return mRetVal.r.PrefixWith("UOM Conversion Failed. Lookup of the Profile ID UOM failed.")
		End If

		Return cUOM.Convert(OriginalQty, FromUOM, WasteMasterUOM, ConvertedQty)

	End Function

	''' <summary>
	''' Checks whether UOM is in the HZT_UOMTypes table
	''' </summary>
	Public Shared Function Exists(ByVal UOM As String) As cRetval

		Dim count As Object = Nothing
		' The query returns a count of matching rows. CInt of a Nothing result is 0, so an empty
		' answer is reported as an unknown unit rather than as an error.
		Dim res As Boolean = IMECdb.ExecuteScalar(Of String)(HazMatDLL.SQLs.Query.UOMTypes_Count(UOM), count, "U")

		If res = False Then
			Return New cRetval(eRetval.Error, "Error looking up UOM " & UOM.Trim)

		ElseIf CInt(count) = 0 Then
			Return New cRetval(eRetval.Invalid, "UOM " & UOM.Trim & " does not exist")

		Else
			Return New cRetval(eRetval.Valid)

		End If


	End Function

	''' <summary>
	''' Adds the HZ_Qty of every row, each converted from its HZ_OriginalUOM or HZ_UOM (chosen by
	''' UOMFieldName) into ToUOM, and returns the total through TotalQty. Conversion problems from
	''' all rows are gathered and returned together as one Invalid result after the loop.
	''' </summary>
	Public Shared Function SumTable( _
		ByVal dtToBeSummed As List(Of TrackingIDXrefWasteMaster), _
		ByVal QtyFieldName As String, _
		ByVal UOMFieldName As String, _
		ByRef ToUOM As String, _
		ByRef TotalQty As Decimal, _
		Optional ByVal RowFilter As String = Nothing, _
		Optional ByVal UseUOMofFirstRecord As Boolean = False) As cRetval
		'### Loop to cycle through the datatable rows

		Try

			TotalQty = 0

			If dtToBeSummed Is Nothing Then
				Return New cRetval(eRetval.Error, My.Resources.ResourcesNew.ERROR_Could_Not_Sum_Table_Datatable_Parameter_Missing)
			End If

			'Set ToUOM to that of the first row
			If UseUOMofFirstRecord Then
				' With UseUOMofFirstRecord set, the first row's unit, upper-cased and trimmed,
				' becomes the target and is handed back to the caller through ByRef ToUOM. An
				' empty list sets it to empty.
				Dim dtrEx As TrackingIDXrefWasteMaster = dtToBeSummed.FirstOrDefault()

				If dtrEx Is Nothing Then
					ToUOM = ""
				Else
					If UOMFieldName = "HZ_OriginalUOM" Then
						ToUOM = dtrEx.HZ_OriginalUOM.ToString.ToUpper.Trim
					ElseIf UOMFieldName = "HZ_UOM" Then
						ToUOM = dtrEx.HZ_UOM.ToString.ToUpper.Trim
					End If

				End If

			End If

			Dim TotalQtyMaybe As Nullable(Of Decimal) = 0D

			Try
				' This raw sum mixes units and serves only as a quick test for an empty job. If it
				' is zero, has no value or throws, the method returns Valid with a total of 0 and
				' does no conversions.
				TotalQtyMaybe = dtToBeSummed.Sum(Function(sumit) sumit.HZ_Qty)
			Catch
				TotalQtyMaybe = 0D
			End Try


			If dtToBeSummed.Count = 0 OrElse Not TotalQtyMaybe.HasValue OrElse TotalQtyMaybe.Value = 0 Then

				TotalQty = 0
				Return New cRetval(eRetval.Valid)

			End If

			'Just sum up all the qtys.
			Dim dblQty As Decimal = 0
			Dim strUOM As String = ""

			' The list is known to be non-empty here, so an empty target means the first row
			' carried no unit.
			If UseUOMofFirstRecord And ToUOM = "" Then
				Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_Could_Not_Sum_Table_No_Records_Have_UOM)
			Else
				Dim retvals As New cRetval(eRetval.Valid)
				For Each row As TrackingIDXrefWasteMaster In dtToBeSummed

					' The quantity resets on each row but strUOM does not. A row without a usable
					' unit or quantity therefore adds 0 under the previous row's unit; on the
					' first row, an empty unit fails Exists and is recorded as a problem instead.
					dblQty = 0

					'Set the Qty and UOM.
					If UOMFieldName = "HZ_OriginalUOM" Then
						If Not row.HZ_OriginalUOM Is Nothing AndAlso Not row.HZ_OriginalUOM = vbNullString AndAlso Not row.HZ_OriginalUOM = vbNullChar AndAlso Not row.HZ_OriginalUOM = Nothing AndAlso Not row.HZ_OriginalUOM.ToString.Trim = "" Then
							If Not row.HZ_Qty Is Nothing Then
								If Not row.HZ_Qty.ToString.Trim = "" Then
									'Get qty and uom from the row
									Try
										dblQty = System.Convert.ToDecimal(row.HZ_Qty)
									Catch
										dblQty = 0
									End Try
									strUOM = row.HZ_OriginalUOM.ToString


								End If
							End If
						End If


					ElseIf UOMFieldName = "HZ_UOM" Then
						If Not row.HZ_UOM Is Nothing AndAlso Not row.HZ_UOM = vbNullString AndAlso Not row.HZ_UOM = vbNullChar AndAlso Not row.HZ_UOM = Nothing AndAlso Not row.HZ_UOM.ToString.Trim = "" Then
							If Not row.HZ_Qty Is Nothing Then
								If Not row.HZ_Qty.ToString.Trim = "" Then
									'Get qty and uom from the row
									Try
										dblQty = System.Convert.ToDecimal(row.HZ_Qty)
									Catch
										dblQty = 0
									End Try
									strUOM = row.HZ_UOM.ToString

								End If
							End If
						End If
					End If

					Dim LineQty As Decimal

					mRetVal.r = cUOM.Convert(dblQty, strUOM, ToUOM, LineQty)
					If Not mRetVal.r.IsValid Then
						' Failures are gathered rather than returned at once, so every row is
						' tried and all messages reach the caller.
						retvals += mRetVal.r

					End If
					TotalQty += LineQty

				Next
				If Not retvals.IsValid Then
					Return retvals.PrefixWith(My.Resources.ResourcesNew.ERROR_Could_Not_Calculate_Sum_of_All_Quantities & "")
				End If

			End If

			Return New cRetval(eRetval.Valid)

		Catch ex As Exception

			Return New cRetval(eRetval.Error, "Error in cUOM.SumTable. " & ex.Message)

		End Try


	End Function

	Public Shared Function GetDescription(ByVal UOM As String, ByRef Description As String) As cRetval

		Dim Desc As Object = Nothing
		Dim success As Boolean = IMECdb.ExecuteScalar(Of Object)(HazMatDLL.SQLs.Query.UOMTypes_Description(UOM), Desc, "U")

		If success = False Then
			Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Failed_to_Look_Up_Description_for_UOM_Type, UOM))
		End If

		' A Nothing result means the unit has no row and is reported as an Error, not as Invalid
		' the way Exists reports it. A row with an empty description yields an empty string.
		If Desc Is Nothing Then
			Return New cRetval(eRetval.Error, "UOM " & UOM & " does not exist.")
		End If

		If String.IsNullOrEmpty(CStr(Desc)) Then
			Description = ""
		Else
			Description = Desc.ToString
		End If

		Return New cRetval(eRetval.Valid)

	End Function

	Public Shared Function GetDefaultUOM() As String

		Dim DefaultUOM As String = ""
		If Not LastSelectedUOM = "" Then
			Return LastSelectedUOM
		End If

		' With no remembered choice, US installations default to lb and others to kg. That code is
		' returned only if it exists in the unit table; otherwise, or if the existence lookup
		' fails, the result is empty.
		If cSysParams.HZ_USInstallation = True Then
			DefaultUOM = "lb"
		Else
			DefaultUOM = "kg"
		End If

		'Check this UOM is in HZT_UOMTypes
		If Exists(DefaultUOM).IsValid = True Then
			Return DefaultUOM
		End If

		Return ""


	End Function

	Public Shared Function PercentUOM() As String

		' Unlike GetConversionFactor, this passes any exception from reading the parameter on to
		' the caller.
		Return cSysParams.HZ_PercentageUOM

	End Function

End Class
