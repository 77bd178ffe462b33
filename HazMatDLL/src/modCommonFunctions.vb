' Shared lookup and validation helpers for the waste application. Most routines run a query
' through IMECdb and copy the first row, or all rows, into ByRef outputs. The Boolean result
' reports whether the query ran, and a separate ByRef flag or a cRetval reports whether the
' expected data was found. The validation, copy, zone and tare routines reset the shared
' FENDELIOModelClass message text and type and then write user-facing text into them, so callers
' must read those fields before calling another helper. The inventory routine builds
' per-waste-code totals first and then per-tracked-item ratios that look up those totals by waste
' code, so the waste-level list must be complete before the item pass. The tare routine uses the
' UOM conversion lookup in both directions.
Imports System.Threading.Tasks
Imports HazMat.DataObjects
Imports HazMatDLL.UserDefinedTypes
Imports HazMatDLL.SQLs
Imports HazMatSharedBusiness
Imports HazMat.Utils

Module modCommonFunctions

    ''' <summary>
    ''' Selects which "does not exist" or "not in this zone" wording ValidateStorageUnit appends to
    ''' its message; both Select Case blocks there handle all three values.
    ''' </summary>
    Enum StorageUnitRole As Byte
        StorageUnit = 0
        TOStorageUnit = 1
        FROMStorageUnit = 2
    End Enum

   
    ''' <summary>
    ''' One row per waste code in a unit's inventory.
    ''' StorageUnit_GetInventoryOfWasteInUnit_WithQtyRatios creates it in its first pass and
    ''' completes it in its second pass; its tracked-item pass then finds the row by WasteCode.
    ''' </summary>
    Public Class cUnitWasteInfo_AtWasteLevel

        ''' <summary>
        ''' The constructor does not set QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit.
        ''' The inventory routine's second pass fills it, so a row read before that pass still holds
        ''' Nothing there.
        ''' </summary>
        Sub New(wasteCode As String, shippingUOM As String, conversionFactor As Decimal, qtyOfThisWasteCode_ShippingUOM_Or_Unquantified As Decimal, qtyOfThisWasteCode_RequestedUOM_Or_Unquantified As Decimal, percentageOfTotalQtyInUnit As Decimal, qtyToTransact_RequestedUOM As Decimal)
            Me.WasteCode = wasteCode
            Me.ShippingUOM = shippingUOM
            Me.ConversionFactor = conversionFactor
            Me.QtyOfThisWasteCode_ShippingUOM_Or_Unquantified = qtyOfThisWasteCode_ShippingUOM_Or_Unquantified
            Me.QtyOfThisWasteCode_RequestedUOM_Or_Unquantified = qtyOfThisWasteCode_RequestedUOM_Or_Unquantified
            Me.PercentageOfTotalQtyInUnit = percentageOfTotalQtyInUnit
            Me.QtyToTransact_RequestedUOM = qtyToTransact_RequestedUOM
        End Sub

        ''' <summary>
        ''' Compared with each tracked item's HZ_Waste in the item pass; the first row with an equal
        ''' code is used.
        ''' </summary>
        Public WasteCode As String

        Public ShippingUOM As String

        ''' <summary>
        ''' Zero when the inventory was built as an estimate or for unquantified waste. Otherwise it
        ''' is the factor from the query, and a factor of zero means the quantity was taken without
        ''' conversion.
        ''' </summary>
        Public ConversionFactor As Decimal

        ''' <summary>
        ''' Holds the quantity as read from TotalQtyPerWaste, before any conversion factor, in both
        ''' branches of the inventory routine.
        ''' </summary>
        Public QtyOfThisWasteCode_ShippingUOM_Or_Unquantified As Decimal


        ''' <summary>
        ''' In the quantified branch this is the converted quantity (original times factor, rounded
        ''' to 6 places); otherwise it equals the previous field. It is the numerator for
        ''' PercentageOfTotalQtyInUnit and the divisor for the item-level share of this code.
        ''' </summary>
        Public QtyOfThisWasteCode_RequestedUOM_Or_Unquantified As Decimal


        ''' <summary>
        ''' Created as 0 and recalculated in the second pass as this row's share of the unit total,
        ''' on a 0 to 100 scale.
        ''' </summary>
        Public PercentageOfTotalQtyInUnit As Decimal

        ''' <summary>
        ''' The inventory routine fills it with GetValueOrDefault, so it stores 0 rather than
        ''' Nothing when no quantity was given.
        ''' </summary>
        Public QtyToTransact_RequestedUOM? As Decimal

        ''' <summary>
        ''' Result of the second pass: the part of the requested transaction quantity that falls to
        ''' this waste code, or 0 when no positive quantity was requested.
        ''' </summary>
        Public QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit As Decimal?

    End Class

    ''' <summary>
    ''' One row per tracked item in the unit. It carries the item's share of the whole unit and of
    ''' its own waste code, plus the amount to take out of the from-unit and put into the to-unit.
    ''' </summary>
    Public Class cUnitWasteInfo_AtTrackedItemLevel

        ''' <summary>
        ''' Every argument is stored as given; the inventory routine passes 0 rather than Nothing
        ''' for both transaction amounts when nothing is to be transacted.
        ''' </summary>
        Sub New(trackingID As String, wasteCode As String, qtyOfThisTrackedItem_OriginalUOM As Decimal, qtyOfThisTrackedItem_RequestedUOM As Decimal, percentageOfTotalQtyInUnit As Decimal, percentageOfTotalQtyForThisWasteCodeInUnit As Decimal, qtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit As Decimal?, qtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit As Decimal?)
            Me.TrackingID = trackingID
            Me.WasteCode = wasteCode

            Me.QtyOfThisTrackedItem_OriginalUOM = qtyOfThisTrackedItem_OriginalUOM

            Me.QtyOfThisTrackedItem_RequestedUOM = qtyOfThisTrackedItem_RequestedUOM

            Me.PercentageOfTotalQtyInUnit = percentageOfTotalQtyInUnit

            Me.PercentageOfTotalQtyForThisWasteCodeInUnit = percentageOfTotalQtyForThisWasteCodeInUnit

            Me.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit = qtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit
            Me.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit = qtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit

        End Sub

        Public TrackingID As String

        Public WasteCode As String

        ''' <summary>
        ''' The item's HZ_QTY as stored, before any conversion.
        ''' </summary>
        Public QtyOfThisTrackedItem_OriginalUOM As Decimal

        ''' <summary>
        ''' Equals the original quantity for estimates and unquantified waste; otherwise it is
        ''' HZ_QTY times the item's conversion factor, rounded to 6 places.
        ''' </summary>
        Public QtyOfThisTrackedItem_RequestedUOM As Decimal

        ''' <summary>
        ''' Item quantity divided by the unit total, times 100, rounded to 6 places; 0 when the unit
        ''' total is 0.
        ''' </summary>
        Public PercentageOfTotalQtyInUnit As Decimal


        'Normalized to Unquantified as per the ShippingUOM as stored for this Waste in the Waste Master
        Public PercentageOfTotalQtyForThisWasteCodeInUnit As Decimal

        ''' <summary>
        ''' Amount to take out of the source unit.
        ''' </summary>
        Public QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit? As Decimal
        ''' <summary>
        ''' Amount to put into the destination unit. It differs from the from-unit amount only for
        ''' unquantified waste moving between units of different size, where it is rescaled by the
        ''' size-difference percentage.
        ''' </summary>
        Public QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit? As Decimal


    End Class

#Region "MobileMenus_"

    ''' <summary>
    ''' Fills dsDBData with the applet parameter rows for one menu option. Returns False only when
    ''' the query fails; an empty result still returns True, so callers must check the list count.
    ''' </summary>
    Function AppletParameters_Retrieve(sMenuName As String, sMenuOptionName As String, ByRef dsDBData As List(Of HZP_MobileMenusAppletDetails)) As Boolean

        If Not IMECdb.ExecuteQuery(Query.MobileMenu_RetrieveParameterDetailsForMobileMenuOption(sMenuName, sMenuOptionName), dsDBData, "U") Then
            Return False
        End If

        Return True

    End Function

#End Region

#Region "USEPAWastes_"

    ''' <summary>
    ''' Returns Valid whenever the lookup query runs, even if no codes are found, so an empty list
    ''' is not an error. A failed query or any exception returns Error with a message that names the
    ''' profile or carries the exception text.
    ''' </summary>
    Function EPAWasteCodes_GetForWasteProfile(WasteProfile As String, ByRef USEPAWastesCodesForWasteProfile As List(Of HZT_USEPA_Waste_Codes)) As cRetval

        Dim sMsg As String = ""


        Try

            ' A null profile is treated as an empty string, and single quotes are doubled so the
            ' value can sit inside the SQL string literal. DISTINCT collapses a code linked to the
            ' profile more than once, and the list is sorted by code.
            If Not IMECdb.ExecuteQuery(Of HZT_USEPA_Waste_Codes)(String.Format("SELECT DISTINCT epa.HZ_WasteCode FROM HZT_USEPA_Waste_Codes epa INNER JOIN HZP_USEPA_Waste_Array xref ON xref.HZ_WasteCodeKey = epa.HZ_WasteCodeKey WHERE xref.HZ_Waste = '{0}' ORDER BY epa.HZ_WasteCode", If(WasteProfile, "").Replace("'", "''")), USEPAWastesCodesForWasteProfile, "U") Then
                sMsg = String.Format("[modCommonFunctions.EPAWasteCodes_GetForWasteProfile()] - Error retrieving the EPA Waste Codes for the Waste Profile ID ({0}).", WasteProfile)
                Return New cRetval(eRetval.Error, sMsg)
            End If

            Return New cRetval(eRetval.Valid)

        Catch ex As Exception

            sMsg = "Exception in [modCommonFunctions.EPAWasteCodes_GetForWasteProfile()]. Ex = " & ex.Message

            Return New cRetval(eRetval.Error, sMsg)

        End Try


    End Function


#End Region

#Region "Printer_"


    ''' <summary>
    ''' Returns False when the query fails. Returns True with bLogicSuccess False when the zone has
    ''' no default printer; sDefaultPrinter then keeps whatever the caller passed in.
    ''' </summary>
    Function Printer_RetrieveDefaultWithinZone(sSite As String, sZone As String, ByRef sDefaultPrinter As String, ByRef bLogicSuccess As Boolean) As Boolean

        bLogicSuccess = True

        Dim dsDBData As New List(Of HZP_Printers)


        If Not IMECdb.ExecuteQuery(Of HZP_Printers)(Query.Printer_RetrieveDefaultWithinZone(sSite, sZone), dsDBData, "U") Then
            dsDBData = Nothing
            Return False
        End If


        ' "No printer" is a logical result, not a failure, so the return value stays True.
        If dsDBData.Count <= 0 Then
            bLogicSuccess = False
            dsDBData = Nothing
            Return True
        Else
            ' Only the first row is used when the query returns more than one.
            sDefaultPrinter = dsDBData(0).HZ_Printer.ToString.Trim
        End If


        dsDBData = Nothing


        Return True

    End Function

    ''' <summary>
    ''' Printers is replaced with a new empty list before the query. On query failure or no rows the
    ''' caller therefore gets an empty list, not its old contents.
    ''' </summary>
    Function Printer_RetrieveAll_WithinSite_ZoneOptional(Site As String, ByRef Printers As List(Of ArrayPrinters), ByRef LogicSuccess As Boolean, Optional Zone As String = "") As Boolean

        LogicSuccess = True
        Printers = New List(Of ArrayPrinters)

        Dim dsDBData As New List(Of HZP_Printers)


        ' An empty Zone is passed straight to the query builder, which is what makes the zone
        ' filter optional.
        If Not IMECdb.ExecuteQuery(Of HZP_Printers)(Query.Printer_RetrievePrinters_WithinSite_ZoneOptional(Site, Zone), dsDBData, "U") Then
            dsDBData = Nothing
            Return False
        End If


        If dsDBData.Count <= 0 Then
            LogicSuccess = False
            dsDBData = Nothing
            Return True
        End If

        ' Each printer name is trimmed, keeping the order in which the query returned the rows.
        For idx As Integer = 0 To dsDBData.Count - 1
            Printers.Add(New ArrayPrinters With _
                    {.Printer = dsDBData(idx).HZ_Printer.ToString.Trim})
        Next


        dsDBData = Nothing


        Return True

    End Function

#End Region

    ''' <summary>
    ''' Looks up a conversion from the first UOM to the second. The return value reports whether the
    ''' query ran; bLogicSuccess reports whether a conversion row was found; the factor output is
    ''' left untouched when none is found.
    ''' </summary>
    Function UOM_Can1stUOMbeConvertedTo2ndUOM(s1stUOM As String, s2ndUOM As String, ByRef decUOMConversionFactorToUse As Decimal, ByRef bLogicSuccess As Boolean) As Boolean

        ' Starts False, unlike the other lookups here, so "not found" is the default and only a
        ' returned row sets it True.
        bLogicSuccess = False


        Dim dsDBData As New List(Of HZT_UOM)

        If Not IMECdb.ExecuteQuery(Query.UOM_CanOneUOMbeConvertedToAnotherUOM(s1stUOM, s2ndUOM), dsDBData, "U") Then
            dsDBData = Nothing
            Return False
        End If

        If dsDBData.Count > 0 Then
            ' Takes the first row's factor. The tare routine multiplies by it to convert a
            ' quantity from the first UOM into the second.
            decUOMConversionFactorToUse = CDec(dsDBData(0).HZ_ConvFactor.Value)
            bLogicSuccess = True
        End If

        dsDBData = Nothing


        Return True


    End Function

#Region "StorageUnit_"

    ''' <summary>
    ''' Checks that the unit exists at the site, ignoring zone. Returns False only when the lookup
    ''' fails or the row cannot be copied, with message type 2. A missing unit returns True with
    ''' bIsValid False and message type 3, so callers must test both the return value and bIsValid.
    ''' </summary>
    Function ValidateStorageUnit(bIsParameterValue As Boolean, sSite As String, sStorageUnit As String, uUnitRole As StorageUnitRole, ByRef STORAGEUNIT As HazMatDLL.UserDefinedTypes.UDT_StorageUnit, ByRef bIsValid As Boolean) As Boolean

        ' Clears the shared message so that an earlier message is not left in place when the unit
        ' is found.
        FENDELIOModelClass.sClientMessageText = "" : FENDELIOModelClass.iClientMessageType = 0

        bIsValid = True

        Dim m As String

        If Not StorageUnit_RetrieveDetails(sSite, sStorageUnit, STORAGEUNIT, bIsValid, eStorageUnits.HZP_Storage_Units) Then

            ' When the unit came from a configured parameter, the parameter error text is put
            ' first, followed by a blank line.
            If bIsParameterValue Then
                m = ResourcesOld.Parameter_ERROR_Validating & vbNewLine & vbNewLine & ResourcesOld.StorageUnit_ERROR_Validating
            Else
                m = ResourcesOld.StorageUnit_ERROR_Validating
            End If

            FENDELIOModelClass.sClientMessageText = m

            FENDELIOModelClass.iClientMessageType = 2

            Return False

        End If


        ' bIsValid was set False by the lookup because no row matched the site and unit.
        If Not bIsValid Then
            'Validate for Existence

            If bIsParameterValue Then
                m = ResourcesOld.Parameter_ISSUE_Setup & vbNewLine & vbNewLine
            Else
                m = ""
            End If


            ' The role changes only the wording; the unit name is appended after it in every case.
            Select Case uUnitRole
                Case StorageUnitRole.FROMStorageUnit
                    m &= ResourcesOld.StorageUnit_DoesNotExistFROMUnit
                Case StorageUnitRole.StorageUnit
                    m &= ResourcesOld.StorageUnit_DoesNotExist
                Case StorageUnitRole.TOStorageUnit
                    m &= ResourcesOld.StorageUnit_DoesNotExistTOUnit
            End Select

            m &= ResourcesOld.LABEL_StorageUnit & ": " & sStorageUnit

            FENDELIOModelClass.sClientMessageText = m

            FENDELIOModelClass.iClientMessageType = 3


        End If


        Return True


    End Function

    ''' <summary>
    ''' Zone-aware check. If the unit is not found in the given zone, it falls back to the site-only
    ''' overload. A unit missing from the site leaves bIsValid False with that overload's message. A
    ''' unit found in another zone ends with bIsValid True, and either no message or a type 4
    ''' prompt, depending on WarnIfZoneMismatch.
    ''' </summary>
    Function ValidateStorageUnit(bIsParameterValue As Boolean, sSite As String, sZone As String, sStorageUnit As String, uUnitRole As StorageUnitRole, ByRef STORAGEUNIT As UDT_StorageUnit, ByRef bIsValid As Boolean, Optional WarnIfZoneMismatch As Boolean = True) As Boolean

        FENDELIOModelClass.sClientMessageText = "" : FENDELIOModelClass.iClientMessageType = 2

        bIsValid = True


        ' On success STORAGEUNIT holds the row matched within the zone; if there was no match, the
        ' site-only lookup below fills it.
        If Not StorageUnit_RetrieveDetails(sSite, sZone, sStorageUnit, STORAGEUNIT, bIsValid) Then

            Dim m As String


            If bIsParameterValue Then
                m = ResourcesOld.Parameter_ERROR_Validating & vbNewLine & vbNewLine & ResourcesOld.StorageUnit_ERROR_Validating
            Else
                m = ResourcesOld.StorageUnit_ERROR_Validating
            End If

            FENDELIOModelClass.sClientMessageText = m

            FENDELIOModelClass.iClientMessageType = 2

            Return False

        End If


        ' No row matched site, zone and unit together, so check whether the unit exists anywhere
        ' at the site.
        If Not bIsValid Then
            'Validate for Existence
            Dim bIssue As Boolean


            ' bIssue receives the site-level existence result: True means the unit exists at the
            ' site, so the only problem is its zone. This nested call also rewrites the shared
            ' message fields.
            If Not ValidateStorageUnit(bIsParameterValue, sSite, sStorageUnit, uUnitRole, STORAGEUNIT, bIssue) Then
                Return False
            End If

            If bIssue Then

                ' Callers that accept a unit from any zone get success with no prompt; the message
                ' cleared by the nested call stays empty.
                If Not WarnIfZoneMismatch Then
                    bIsValid = True

                    Return True
                End If

                Dim m As String

                If bIsParameterValue Then
                    m = ResourcesOld.Parameter_Setup & ""
                Else
                    m = ""
                End If

                Select Case uUnitRole
                    Case StorageUnitRole.StorageUnit
                        ' STORAGEUNIT was filled by the site-only lookup, so sUnit here and sZone
                        ' below describe the unit as found, not the zone that was asked for.
                        m &= String.Format(ResourcesOld.StorageUnit_NotInSameZoneAsNewWaste, STORAGEUNIT.sUnit)
                        m &= ResourcesOld.Zone_WasteCreationZone & ": " & sZone
                    Case StorageUnitRole.FROMStorageUnit
                        m &= ResourcesOld.StorageUnit_NotInThisZoneFROMUnit
                        m &= ResourcesOld.LABEL_StorageUnit & ": " & STORAGEUNIT.sUnit
                    Case StorageUnitRole.TOStorageUnit
                        m &= ResourcesOld.StorageUnit_NotInThisZoneTOUnit
                        m &= ResourcesOld.LABEL_StorageUnit & ": " & STORAGEUNIT.sUnit
                End Select

                ' The message ends with a question, and type 4 is set so the caller can ask the
                ' user whether to use the unit from the other zone. bIsValid is set True so that
                ' the decision rests on that answer.
                m &= ResourcesOld.LABEL_ZoneOfStorageUnit & ": " & STORAGEUNIT.sZone & ResourcesOld.DoYouWantToUseIt

                FENDELIOModelClass.sClientMessageText = m

                FENDELIOModelClass.iClientMessageType = 4

                bIsValid = True

            End If

        End If


        Return True


    End Function

    ''' <summary>
    ''' Returns False when the query fails or the row cannot be copied, and True with bLogicSuccess
    ''' False when no unit matches the site and name.
    ''' </summary>
    Function StorageUnit_RetrieveDetails(sSite As String, sStorageUnit As String, ByRef STORAGEUNIT As UDT_StorageUnit, ByRef bLogicSuccess As Boolean, Optional Target As eStorageUnits = eStorageUnits.HZP_Storage_Units) As Boolean

        bLogicSuccess = True

        Dim dsDBData As New List(Of HZP_Storage_Units)

        If Not IMECdb.ExecuteQuery(Of HZP_Storage_Units)(Query.StorageUnit_CheckExists(sSite, sStorageUnit, eStorageUnits.HZP_Storage_Units), dsDBData, "U") Then
            dsDBData = Nothing
            Return False
        End If

        ' An empty result leaves STORAGEUNIT untouched.
        If dsDBData.Count <= 0 Then
            bLogicSuccess = False
            dsDBData = Nothing
            Return True
        End If

        ' Only the first matching row is copied, and the return value is whatever the copy
        ' reports.
        Dim bReturn As Boolean = FillUDT_StorageUnit(dsDBData(0), STORAGEUNIT)

        dsDBData = Nothing

        Return bReturn

    End Function

    ''' <summary>
    ''' Same contract as the site-only overload, but the match also requires the zone. A unit in
    ''' another zone of the same site therefore reports bLogicSuccess False.
    ''' </summary>
    Function StorageUnit_RetrieveDetails(sSite As String, sZone As String, sStorageUnit As String, ByRef STORAGEUNIT As UDT_StorageUnit, ByRef bLogicSuccess As Boolean) As Boolean

        bLogicSuccess = True

        Dim dsDBData As New List(Of HZP_Storage_Units)

        If Not IMECdb.ExecuteQuery(Of HZP_Storage_Units)(Query.StorageUnit_CheckExists(sSite, sZone, sStorageUnit), dsDBData, "U") Then
            dsDBData = Nothing
            Return False
        End If

        If dsDBData.Count <= 0 Then
            bLogicSuccess = False
            dsDBData = Nothing
            Return True
        End If

        Dim bReturn As Boolean = FillUDT_StorageUnit(dsDBData(0), STORAGEUNIT)

        dsDBData = Nothing

        Return bReturn

    End Function

    ''' <summary>
    ''' Copies one storage unit row into the structure, trimming each text column. Any exception
    ''' while reading a column sets message type 2 with the exception text and returns False,
    ''' leaving the structure partly filled.
    ''' </summary>
    Function FillUDT_StorageUnit(drStorageUnit As HZP_Storage_Units, ByRef STORAGEUNIT As UDT_StorageUnit) As Boolean

        FENDELIOModelClass.sClientMessageText = "" : FENDELIOModelClass.iClientMessageType = 0


        Try

            STORAGEUNIT.sUnit = drStorageUnit.HZ_Unit.ToString.Trim
            STORAGEUNIT.sSite = drStorageUnit.HZ_Site.ToString.Trim
            STORAGEUNIT.sZone = drStorageUnit.HZ_Zone.ToString.Trim
            STORAGEUNIT.sUnitType = drStorageUnit.HZ_UnitType.ToString.Trim


            ' The tare is assigned only when the column has a value, so a null tare leaves decTare
            ' as it was in the structure passed in.
            If drStorageUnit.HZ_Tare.HasValue AndAlso Not String.IsNullOrEmpty(CStr(drStorageUnit.HZ_Tare.Value)) Then STORAGEUNIT.decTare = drStorageUnit.HZ_Tare.Value

            STORAGEUNIT.sTareUOM = drStorageUnit.HZ_TareUOM.ToString.Trim

            STORAGEUNIT.sCleaningNeeded = drStorageUnit.HZ_CleaningNeeded.ToString.Trim
            STORAGEUNIT.sClean = drStorageUnit.HZ_Clean.ToString.Trim

            STORAGEUNIT.sLocation = drStorageUnit.HZ_Location.ToString.Trim

            STORAGEUNIT.sTopHazard = drStorageUnit.HZ_TopHazard.ToString.Trim

            ' Uses cString.CStrEx with an empty default for the last-waste column before trimming.
            STORAGEUNIT.sLastWaste = cString.CStrEx(drStorageUnit.HZ_LastWaste, "").Trim

        Catch ex As Exception

            FENDELIOModelClass.sClientMessageText = ex.Message
            FENDELIOModelClass.iClientMessageType = 2

            Return False

        End Try

        Return True


    End Function

    ''' <summary>
    ''' TrackedItems is replaced by a fresh list that the query fills directly. bLogicSuccess is
    ''' False when no item is found in any of the given units, while the return value is still True.
    ''' </summary>
    Function StorageUnit_RetrieveAllTrackedItemsInStorageUnits(Units As List(Of Storage_Xref_Waste), ByRef TrackedItems As List(Of HZP_TrackingID), ByRef bLogicSuccess As Boolean) As Boolean

        bLogicSuccess = True

        TrackedItems = New List(Of HZP_TrackingID)


        If Not IMECdb.ExecuteQuery(Of HZP_TrackingID)(Query.StorageUnit_RetrieveAllTrackedItemsInStorageUnits(Units), TrackedItems, "U") Then
            Return False
        End If

        If TrackedItems.Count <= 0 Then
            bLogicSuccess = False
            Return True
        End If

        Return True


    End Function

    ''' <summary>
    ''' Builds a unit's inventory in three passes: per-waste-code totals; each code's share of the
    ''' unit and its part of the requested transaction; then the same figures per tracked item. An
    ''' empty unit, mixed quantified and unquantified waste, or a UOM that does not fit the contents
    ''' returns Invalid. Missing conversion factors, query failures and exceptions return Error.
    ''' Outputs are reset first, so after an early return they hold only what was built up to that
    ''' point.
    ''' </summary>
    Function StorageUnit_GetInventoryOfWasteInUnit_WithQtyRatios(QtyToTransactIsPercentageEstimate As Boolean, RequestedUOM As String, StorageUnit As String, QtyToTransact_RequestedUOM_Or_PercentageEstimate? As Decimal, SizeComparison_FromUnit_ToUnit As cEnums.eUnitSizeComparison, PercentageDifferenceInUnitSize As Decimal?, ByRef UnitWasteInfo_AtWasteLevel As List(Of cUnitWasteInfo_AtWasteLevel), ByRef TotalQtyAllWasteInUnitIn_RequestedUOM_Or_Unquantified As Decimal, ByRef UnitWasteInfo_AtTrackedItemLevel As List(Of cUnitWasteInfo_AtTrackedItemLevel), ByRef AllWasteInUnitIsQuantified As Boolean, ByRef ReturnedUOM_IfIsEstimateOfQuantifiedWaste As String, Optional TargetTable As eTrackingID = eTrackingID.HZP_TrackingID) As cRetval


        '*******************************************************************************************
        'Name:        StorageUnit_GetInventoryOfWasteInUnit_WithQtyRatios()
        '
        'Arguments:   StorageUnit = The Storage Unit that the User wants to perform a certain activity on.
        '             TotalQtyAllWasteInUnitIn_RequestedUOM_Or_Unquantified = This variable will return the total calculated weight of all Waste in the Unit.
        '
        'Creation:    03/23/2009
        '*******************************************************************************************


        Dim sMsg As String = ""

        '---Retrieve all Waste in the Unit The By Weight Amount.
        Dim dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded As List(Of ItemsAndTheirQtyInRequestedUOM) = Nothing

        Try

            ' An estimate is a volume percentage, not a quantity in a UOM, so no UOM is sent to
            ' the first query.
            If QtyToTransactIsPercentageEstimate Then
                RequestedUOM = ""
            End If

            AllWasteInUnitIsQuantified = False

            UnitWasteInfo_AtWasteLevel = New List(Of cUnitWasteInfo_AtWasteLevel)
            UnitWasteInfo_AtTrackedItemLevel = New List(Of cUnitWasteInfo_AtTrackedItemLevel)


            TotalQtyAllWasteInUnitIn_RequestedUOM_Or_Unquantified = 0

            ' Each row carries one waste code's summed quantity, its shipping UOM, its original
            ' UOM and, where a conversion to RequestedUOM exists, a conversion factor.
            If Not IMECdb.ExecuteQuery(Of ItemsAndTheirQtyInRequestedUOM) _
                    (Query.StorageUnit_RetrieveDetailsToCalculateTotalQtyOfTrackedItemsInUnitInRequestedUOM_PerWasteCode(RequestedUOM, StorageUnit, TargetTable), dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded, "U") Then
                Return New cRetval(eRetval.Error, "(1) Error getting Unit Contents with Conversion Factors at Profile ID level.")
            End If

            ' An empty unit is reported as Invalid, not Error, so callers can tell "nothing to
            ' transact" from a failure.
            If dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded Is Nothing OrElse dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded.Count = 0 Then '*** Error
                sMsg = String.Format("(1) No Tracked Items were found in the Storage Unit ({0}).", StorageUnit)

                Return New cRetval(eRetval.Invalid, sMsg)
            Else

                ' Rejects the unit when at least one row is in the percentage UOM and at least one
                ' is not; the comparison ignores case and surrounding spaces.
                If dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded.Where(Function(r) r.HZ_OriginalUOM.ToUpper.Trim <> cSysParams.HZ_PercentageUOM.ToUpper.Trim).Count > 0 _
                        AndAlso dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded.Where(Function(r) r.HZ_OriginalUOM.ToUpper.Trim = cSysParams.HZ_PercentageUOM.ToUpper.Trim).Count > 0 Then

                    sMsg = String.Format("The Storage Unit ({0}) contains both Quantified and Unquantified Waste.", StorageUnit)

                    Return New cRetval(eRetval.Invalid, sMsg)

                End If


                ' True only when no row uses the percentage UOM; by the check above, every row
                ' uses it otherwise.
                AllWasteInUnitIsQuantified = dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded.Where(Function(r) r.HZ_OriginalUOM.ToUpper.Trim = cSysParams.HZ_PercentageUOM.ToUpper.Trim).Count <= 0


                If Not QtyToTransactIsPercentageEstimate Then

                    ' A percentage-UOM request fits only unquantified contents, and any other UOM
                    ' only quantified contents; either mismatch returns Invalid.
                    If RequestedUOM = cSysParams.HZ_PercentageUOM Then

                        If AllWasteInUnitIsQuantified Then

                            sMsg = String.Format("Cannot calculate the total Unquantified Waste in the Storage Unit ({0}) because the Unit contains Quantified Waste.", StorageUnit)

                            Return New cRetval(eRetval.Invalid, sMsg)

                        End If

                    Else
                        If Not AllWasteInUnitIsQuantified Then

                            sMsg = String.Format("Cannot calculate the total Quantified Waste in the Storage Unit ({0}) because the Unit contains Unquantified Waste.", StorageUnit)

                            Return New cRetval(eRetval.Invalid, sMsg)

                        End If
                    End If

                Else

                    ' An estimate against quantified waste is expressed in the first row's
                    ' shipping UOM. That UOM is returned to the caller and the rows are fetched
                    ' again in it. For unquantified waste RequestedUOM stays empty and
                    ' ReturnedUOM_IfIsEstimateOfQuantifiedWaste is not assigned.
                    If AllWasteInUnitIsQuantified Then

                        RequestedUOM = dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded(0).ShippingUOM.ToString
                        ReturnedUOM_IfIsEstimateOfQuantifiedWaste = dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded(0).ShippingUOM.ToString

                        ' Replaces the first result set, so everything below works on the rows
                        ' fetched in the shipping UOM.
                        If Not IMECdb.ExecuteQuery(Of ItemsAndTheirQtyInRequestedUOM) _
                                (Query.StorageUnit_RetrieveDetailsToCalculateTotalQtyOfTrackedItemsInUnitInRequestedUOM_PerWasteCode(RequestedUOM, StorageUnit, TargetTable), dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded, "U") Then
                            Return New cRetval(eRetval.Error, "(2) Error getting Unit Contents with Conversion Factors at Profile ID level.")
                        End If

                        If dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded Is Nothing OrElse dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded.Count = 0 Then '*** Error
                            sMsg = String.Format("(2) No Tracked Items were found in the Storage Unit ({0}).", StorageUnit)

                            Return New cRetval(eRetval.Invalid, sMsg)

                        End If

                    End If

                End If

            End If

        Catch ex As Exception

            sMsg = "(1) Exception within [modCommonFunctions.StorageUnit_GetInventoryOfWasteInUnit_WithQtyRatios()]. Ex = " & ex.Message

            Return New cRetval(eRetval.Error, sMsg)

        End Try


        '------------------------------------------------------------------------
        'Calculate the Qty of each Waste Profile and a Total Qty of all Waste in Unit
        '------------------------------------------------------------------------

        Dim QtyOfThisWasteCodeAtOriginalUOM As Decimal = 0

        ' Reused across rows in both the waste and item passes; each iteration overwrites it
        ' before use.
        Dim ConvFactor As Decimal = 0

        Dim QtyOfThisWasteCodeAtShippingUOM_Or_WillBeZeroIfUnquantified As Decimal = 0


        Try

            ' Pass 1: sums the unit total and adds one waste-level row per waste-code row.
            For Each oWasteInUnit As ItemsAndTheirQtyInRequestedUOM In dtWasteInUnitAtWasteCodeLevelWithConvFactorIfNeeded

                ' Estimates and unquantified waste use the raw quantities and record factor 0. For
                ' example, codes holding 60 and 40 give a unit total of 100.
                If QtyToTransactIsPercentageEstimate OrElse Not AllWasteInUnitIsQuantified Then
                    QtyOfThisWasteCodeAtOriginalUOM = oWasteInUnit.TotalQtyPerWaste

                    TotalQtyAllWasteInUnitIn_RequestedUOM_Or_Unquantified += QtyOfThisWasteCodeAtOriginalUOM

                    ' Both quantity fields get the same raw value, so later percentages are taken
                    ' directly on these figures.
                    UnitWasteInfo_AtWasteLevel.Add(New cUnitWasteInfo_AtWasteLevel(wasteCode:=oWasteInUnit.HZ_Waste.ToString,
                                                                                   shippingUOM:=oWasteInUnit.ShippingUOM.ToString,
                                                                                   conversionFactor:=0,
                                                                                   qtyOfThisWasteCode_ShippingUOM_Or_Unquantified:=QtyOfThisWasteCodeAtOriginalUOM,
                                                                                   qtyOfThisWasteCode_RequestedUOM_Or_Unquantified:=QtyOfThisWasteCodeAtOriginalUOM,
                                                                                   percentageOfTotalQtyInUnit:=0,
                                                                                   qtyToTransact_RequestedUOM:=QtyToTransact_RequestedUOM_Or_PercentageEstimate.GetValueOrDefault()))

                Else
                    ' In the quantified branch, a waste code with no conversion to RequestedUOM
                    ' stops the whole routine with an Error that names both UOMs.
                    If (oWasteInUnit.ConvFactor Is Nothing) Then
                        sMsg = String.Format("Cannot calculate the total quantity of waste in the Storage Unit ({1}) in the UOM ({2}).{0}{0}" & _
                                          "This Unit contains waste for the Profile ID ({3}). The Shipping UOM for this Profile ID in the Waste Master is ({4}).{0}{0}" & _
                                          "No conversion has been defined in order to convert the UOM ({4}) to the UOM ({2}).", vbNewLine, StorageUnit, RequestedUOM, oWasteInUnit.HZ_Waste.ToString, oWasteInUnit.ShippingUOM.ToString)
                        Return New cRetval(eRetval.Error, sMsg)
                    Else
                        QtyOfThisWasteCodeAtOriginalUOM = oWasteInUnit.TotalQtyPerWaste

                        ConvFactor = oWasteInUnit.ConvFactor

                        ' A factor of zero is treated as "no conversion needed". Example: code A
                        ' with 10 and factor 2 gives 20, code B with 5 and factor 0 gives 5, so
                        ' the unit total is 25.
                        If ConvFactor = 0 Then
                            QtyOfThisWasteCodeAtShippingUOM_Or_WillBeZeroIfUnquantified = QtyOfThisWasteCodeAtOriginalUOM
                        Else
                            QtyOfThisWasteCodeAtShippingUOM_Or_WillBeZeroIfUnquantified = Math.Round(QtyOfThisWasteCodeAtOriginalUOM * ConvFactor, 6)
                        End If

                        TotalQtyAllWasteInUnitIn_RequestedUOM_Or_Unquantified += QtyOfThisWasteCodeAtShippingUOM_Or_WillBeZeroIfUnquantified

                        ' The shipping-UOM field receives the unconverted quantity and the
                        ' requested-UOM field the converted one. The factor is kept so that pass 2
                        ' can divide by it.
                        UnitWasteInfo_AtWasteLevel.Add(New cUnitWasteInfo_AtWasteLevel(wasteCode:=oWasteInUnit.HZ_Waste.ToString,
                                                                                   shippingUOM:=oWasteInUnit.ShippingUOM.ToString,
                                                                                   conversionFactor:=ConvFactor,
                                                                                   qtyOfThisWasteCode_ShippingUOM_Or_Unquantified:=QtyOfThisWasteCodeAtOriginalUOM,
                                                                                   qtyOfThisWasteCode_RequestedUOM_Or_Unquantified:=QtyOfThisWasteCodeAtShippingUOM_Or_WillBeZeroIfUnquantified,
                                                                                   percentageOfTotalQtyInUnit:=0,
                                                                                   qtyToTransact_RequestedUOM:=QtyToTransact_RequestedUOM_Or_PercentageEstimate.GetValueOrDefault()))
                    End If
                End If

            Next

        Catch ex As Exception

            sMsg = "(2) Exception within [modCommonFunctions.StorageUnit_GetInventoryOfWasteInUnit_WithQtyRatios()]. Ex = " & ex.Message

            Return New cRetval(eRetval.Error, sMsg)

        End Try


        ' Holds a fraction or a percentage depending on which branch sets it, and is reassigned
        ' before each use.
        Dim PercentageOfWasteInUnit As Decimal


        Dim QtyToTransact_RequestedUOM_Or_Unquantified As Decimal
        Dim QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified As Decimal
        Dim QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit As Decimal

        'Waste (Code) Level:
        'Calculate the PercentageOfTotalQtyInUnit
        'Calculate the QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit
        'IF(QtyToTransact_RequestedUOM is NULL) THEN the QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit will be set to ZERO(0). This situation can arise when doing a Waste Remove Transaction where the User entered a Volume Percentage Remove Estimate.


        Try

            ' Pass 2 needs the final total from pass 1, so it cannot be folded into that loop.
            For Each oWasteLevel As cUnitWasteInfo_AtWasteLevel In UnitWasteInfo_AtWasteLevel

                ' Reset first so that a unit total of zero leaves 0 instead of dividing by zero.
                oWasteLevel.PercentageOfTotalQtyInUnit = 0

                '*** Calculate the Percentage that this Waste Profile takes up of the Total Qty in the Unit.
                If TotalQtyAllWasteInUnitIn_RequestedUOM_Or_Unquantified > 0 Then _
                        oWasteLevel.PercentageOfTotalQtyInUnit = Math.Round((oWasteLevel.QtyOfThisWasteCode_RequestedUOM_Or_Unquantified / TotalQtyAllWasteInUnitIn_RequestedUOM_Or_Unquantified) * 100, 6)

                '*** Calculate the Actual Qty of this Waste Code/Profile to be Transacted to the ToUnit.
                If QtyToTransact_RequestedUOM_Or_PercentageEstimate.HasValue AndAlso QtyToTransact_RequestedUOM_Or_PercentageEstimate.Value > 0 Then

                    ' For estimates and unquantified waste the waste quantity is itself a
                    ' percentage. Example: code A fills 60 of the unit and the estimate is 50, so
                    ' 0.60 × 50 = 30 is moved for A.
                    If QtyToTransactIsPercentageEstimate OrElse Not AllWasteInUnitIsQuantified Then

                        PercentageOfWasteInUnit = (oWasteLevel.QtyOfThisWasteCode_ShippingUOM_Or_Unquantified / 100)

                        QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit = Math.Round(PercentageOfWasteInUnit * QtyToTransact_RequestedUOM_Or_PercentageEstimate.Value, 6)

                        oWasteLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit = QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit
                    Else
                        ' Quantified case, continuing the pass 1 example with 10 requested. A
                        ' holds 80 % of 25, so 0.1 × 80 = 8 in RequestedUOM, then 8 / 2 = 4 in A's
                        ' shipping UOM. B gets 0.1 × 20 = 2, left as is because its factor is 0.
                        QtyToTransact_RequestedUOM_Or_Unquantified = (QtyToTransact_RequestedUOM_Or_PercentageEstimate.Value / 100)

                        PercentageOfWasteInUnit = oWasteLevel.PercentageOfTotalQtyInUnit

                        QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified = (QtyToTransact_RequestedUOM_Or_Unquantified * PercentageOfWasteInUnit)

                        QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified = Math.Round(QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified, 6)

                        'Adjust for the Waste Code ConversionFactor As Given
                        If oWasteLevel.ConversionFactor > 0 Then
                            ' Dividing by the factor reverses the conversion made in pass 1,
                            ' bringing the share back into the shipping UOM.
                            QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified = Math.Round(QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified / oWasteLevel.ConversionFactor, 6)
                        End If

                        oWasteLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit = QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified
                    End If
                Else
                    'Can be set to ZERO since this situation can be encountered when doing a Waste Remove and the User entered a Volume % Estimate and the Volume % Estimate is zero so the Qty/Volume % Estimate is empty.
                    oWasteLevel.QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit = 0
                End If

            Next

        Catch ex As Exception

            sMsg = "(3) Exception within [modCommonFunctions.StorageUnit_GetInventoryOfWasteInUnit_WithQtyRatios()]. Ex = " & ex.Message

            Return New cRetval(eRetval.Error, sMsg)

        End Try


        '------------------------------------------------
        'Fill the List for the retrieved Waste in Unit.
        '------------------------------------------------

        'ItemLevel:
        'Calculate the PercentageOfTotalQtyInUnit
        'Calculate the PercentageOfTotalQtyForThisWasteCodeInUnit
        'Calculate the QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit
        'Calculate the QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit
        'Want to have the Calculation of the Item's RESOLVED Qty in the same place in this method as it is done at the the WasteLevel in order to keep the followign grouping of logic in this method.


        Try

            ' Pass 3 fetches individual tracked items in the same UOM used for the waste-code
            ' rows, so item quantities line up with the totals above.
            Dim TrackingIDsContentsDataSR As New List(Of ItemsAndTheirQtyInRequestedUOM)

            If Not IMECdb.ExecuteQuery(Of ItemsAndTheirQtyInRequestedUOM) _
                    (Query.StorageUnit_RetrieveTrackedItemsAndTheirQtyInRequestedUOM(RequestedUOM, StorageUnit, TargetTable), TrackingIDsContentsDataSR, "U") Then
                Return New cRetval(eRetval.Error, "Error getting Unit Contents with Conversion Factors at Tracked Item level.")
            End If


            ' An item whose waste code has no waste-level row gets no item row, because the inner
            ' loops add one only on a match.
            For Each trackedItem As ItemsAndTheirQtyInRequestedUOM In TrackingIDsContentsDataSR

                If QtyToTransactIsPercentageEstimate OrElse Not AllWasteInUnitIsQuantified Then
                    ' Estimate or unquantified: item quantities are raw. Example: an item holding
                    ' 30 of code A's 60, with a unit total of 100 and an estimate of 50, gives 30
                    ' % of the unit, 50 % of A, and 0.30 × 50 = 15 to move.
                    QtyOfThisWasteCodeAtOriginalUOM = trackedItem.HZ_QTY


                    For Each oWasteLevel As cUnitWasteInfo_AtWasteLevel In UnitWasteInfo_AtWasteLevel

                        If oWasteLevel.WasteCode = trackedItem.HZ_Waste.ToString Then

                            Dim PercentageOfTotalQtyInUnit_OriginalUOM As Decimal = 0

                            ' A unit total of zero leaves the percentage at 0 rather than dividing
                            ' by zero.
                            If TotalQtyAllWasteInUnitIn_RequestedUOM_Or_Unquantified > 0 Then
                                PercentageOfTotalQtyInUnit_OriginalUOM = ((QtyOfThisWasteCodeAtOriginalUOM / TotalQtyAllWasteInUnitIn_RequestedUOM_Or_Unquantified) * 100)
                                PercentageOfTotalQtyInUnit_OriginalUOM = Math.Round(PercentageOfTotalQtyInUnit_OriginalUOM, 6)
                            End If


                            Dim PercentageOfTotalQtyForThisWasteCodeInUnit_OriginalUOM As Decimal = 0

                            ' The divisor is the code's raw quantity from pass 1, matching the raw
                            ' item quantity in the numerator.
                            If oWasteLevel.QtyOfThisWasteCode_ShippingUOM_Or_Unquantified > 0 Then
                                PercentageOfTotalQtyForThisWasteCodeInUnit_OriginalUOM = ((QtyOfThisWasteCodeAtOriginalUOM / oWasteLevel.QtyOfThisWasteCode_ShippingUOM_Or_Unquantified) * 100)
                                PercentageOfTotalQtyForThisWasteCodeInUnit_OriginalUOM = Math.Round(PercentageOfTotalQtyForThisWasteCodeInUnit_OriginalUOM, 6)
                            End If


                            Dim QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit_OriginalUOM As Decimal = 0
                            Dim QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit_OriginalUOM As Decimal = 0

                            '*** Calculate the Actual Qty of this Waste Code/Profile to be Transacted to the ToUnit.
                            If QtyToTransact_RequestedUOM_Or_PercentageEstimate.HasValue AndAlso QtyToTransact_RequestedUOM_Or_PercentageEstimate.Value > 0 Then

                                PercentageOfWasteInUnit = (QtyOfThisWasteCodeAtOriginalUOM / 100)

                                QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit_OriginalUOM = Math.Round(PercentageOfWasteInUnit * QtyToTransact_RequestedUOM_Or_PercentageEstimate.Value, 6)
                                QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit_OriginalUOM = QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit_OriginalUOM

                                ' For unquantified waste going into a unit of another size, the
                                ' to-unit amount is rescaled by PercentageDifferenceInUnitSize.
                                ' With 15 moved and a difference of 200, the to-unit gets 0.15 ×
                                ' 200 = 30 while the from-unit still loses 15.
                                If Not AllWasteInUnitIsQuantified AndAlso SizeComparison_FromUnit_ToUnit <> cEnums.eUnitSizeComparison.SameSize AndAlso PercentageDifferenceInUnitSize IsNot Nothing Then
                                    PercentageOfWasteInUnit = (QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit_OriginalUOM / 100)
                                    QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit_OriginalUOM = Math.Round(PercentageOfWasteInUnit * PercentageDifferenceInUnitSize.Value, 6)
                                End If

                            End If

                            UnitWasteInfo_AtTrackedItemLevel.Add(New cUnitWasteInfo_AtTrackedItemLevel(trackedItem.HZ_TrackingID.ToString, _
                                                                                                       trackedItem.HZ_Waste.ToString, _
                                                                                                       QtyOfThisWasteCodeAtOriginalUOM, _
                                                                                                       QtyOfThisWasteCodeAtOriginalUOM, _
                                                                                                       PercentageOfTotalQtyInUnit_OriginalUOM, _
                                                                                                       PercentageOfTotalQtyForThisWasteCodeInUnit_OriginalUOM, _
                                                                                                       QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit_OriginalUOM, _
                                                                                                       QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit_OriginalUOM))


                            ' Stops at the first matching waste-level row so each item is added at
                            ' most once.
                            Exit For
                        End If

                    Next

                Else
                    ' The quantified branch needs the item's own factor; a null factor aborts with
                    ' an Error and leaves the item list partly filled.
                    If (trackedItem.ConvFactor Is Nothing) Then
                        sMsg = String.Format("Cannot calculate the quantity of waste for the Tracked Item ({1}) in the UOM ({2}).{0}{0}" & _
                                          "The Profile ID for this Tracked Item is ({3}). The Shipping UOM for this Profile ID in the Waste Master is ({4}).{0}{0}" & _
                                          "No conversion has been defined in order to convert the UOM ({4}) to the UOM ({2}).", vbNewLine, trackedItem.HZ_TrackingID.ToString, RequestedUOM, trackedItem.HZ_Waste.ToString, trackedItem.ShippingUOM.ToString)
                        Return New cRetval(eRetval.Error, sMsg)

                    Else
                        QtyOfThisWasteCodeAtOriginalUOM = trackedItem.HZ_QTY

                        ConvFactor = trackedItem.ConvFactor

                        ' Same zero-factor rule as pass 1. With the pass 1 figures, an item of
                        ' code A with 4 and factor 2 becomes 8, which is 32 % of the unit total 25
                        ' and 40 % of A's 20.
                        If ConvFactor = 0 Then
                            QtyOfThisWasteCodeAtShippingUOM_Or_WillBeZeroIfUnquantified = QtyOfThisWasteCodeAtOriginalUOM
                        Else
                            QtyOfThisWasteCodeAtShippingUOM_Or_WillBeZeroIfUnquantified = Math.Round(QtyOfThisWasteCodeAtOriginalUOM * ConvFactor, 6)
                        End If

                        For Each oWasteLevel As cUnitWasteInfo_AtWasteLevel In UnitWasteInfo_AtWasteLevel

                            If oWasteLevel.WasteCode = trackedItem.HZ_Waste.ToString Then

                                Dim PercentageOfTotalQtyInUnit_OriginalUOM As Decimal = 0

                                If TotalQtyAllWasteInUnitIn_RequestedUOM_Or_Unquantified > 0 Then
                                    PercentageOfTotalQtyInUnit_OriginalUOM = Math.Round(((QtyOfThisWasteCodeAtShippingUOM_Or_WillBeZeroIfUnquantified / TotalQtyAllWasteInUnitIn_RequestedUOM_Or_Unquantified) * 100), 6)

                                End If


                                Dim PercentageOfTotalQtyForThisWasteCodeInUnit_OriginalUOM As Decimal = 0

                                ' The divisor is the code's converted quantity, matching the
                                ' converted item quantity in the numerator.
                                If oWasteLevel.QtyOfThisWasteCode_RequestedUOM_Or_Unquantified > 0 Then

                                    PercentageOfTotalQtyForThisWasteCodeInUnit_OriginalUOM = Math.Round(((QtyOfThisWasteCodeAtShippingUOM_Or_WillBeZeroIfUnquantified / oWasteLevel.QtyOfThisWasteCode_RequestedUOM_Or_Unquantified) * 100), 6)

                                End If


                                Dim QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit_OriginalUOM As Decimal = 0
                                Dim QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit_OriginalUOM As Decimal = 0

                                '*** Calculate the Actual Qty of this Waste Code/Profile to be Transacted to the ToUnit.
                                If QtyToTransact_RequestedUOM_Or_PercentageEstimate.HasValue AndAlso QtyToTransact_RequestedUOM_Or_PercentageEstimate.Value > 0 Then

                                    ' With 10 requested, the item above gets 0.1 × 32 = 3.2 in
                                    ' RequestedUOM, then 3.2 / 2 = 1.6 after dividing by the waste
                                    ' code's factor. The from-unit and to-unit amounts are equal
                                    ' here, with no size adjustment.
                                    QtyToTransact_RequestedUOM_Or_Unquantified = (QtyToTransact_RequestedUOM_Or_PercentageEstimate.Value / 100)

                                    QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified = QtyToTransact_RequestedUOM_Or_Unquantified * PercentageOfTotalQtyInUnit_OriginalUOM

                                    QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified = Math.Round(QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified, 6)

                                    If oWasteLevel.ConversionFactor > 0 Then
                                        QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified = Math.Round(QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified / oWasteLevel.ConversionFactor, 6)
                                    End If

                                    QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit_OriginalUOM = QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified
                                    QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit_OriginalUOM = QtyToTransact_ShippingUOM_Or_WillBeZeroIfUnquantified

                                End If

                                ' The item row keeps the raw HZ_QTY as its original quantity and
                                ' the converted figure as its requested-UOM quantity.
                                UnitWasteInfo_AtTrackedItemLevel.Add(New cUnitWasteInfo_AtTrackedItemLevel(trackedItem.HZ_TrackingID.ToString, _
                                                                                                           trackedItem.HZ_Waste.ToString, _
                                                                                                           QtyOfThisWasteCodeAtOriginalUOM, _
                                                                                                           QtyOfThisWasteCodeAtShippingUOM_Or_WillBeZeroIfUnquantified, _
                                                                                                           PercentageOfTotalQtyInUnit_OriginalUOM, _
                                                                                                           PercentageOfTotalQtyForThisWasteCodeInUnit_OriginalUOM, _
                                                                                                           QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_FromUnit_OriginalUOM, _
                                                                                                           QtyToTransact_ShippingUOM_PercentageOfTotalQtyIn_ToUnit_OriginalUOM))


                                Exit For
                            End If

                        Next

                    End If
                End If

            Next

        Catch ex As Exception

            sMsg = "(4) Exception within [modCommonFunctions.StorageUnit_GetInventoryOfWasteInUnit_WithQtyRatios()]. Ex = " & ex.Message

            Return New cRetval(eRetval.Error, sMsg)

        End Try

        '--------------------------------------
        'In case of no errors, return success.
        '--------------------------------------

        Return New cRetval(eRetval.Valid)

    End Function

#End Region

    ''' <summary>
    ''' Returns False on query failure, or on an exception while copying (message type 2). Returns
    ''' True with bLogicSuccess False when the site has no such zone. Only the first row is used.
    ''' </summary>
    Function Zone_RetrieveDetails(sSite As String, sZone As String, ByRef ZONE As HazMatDLL.UserDefinedTypes.UDT_WasteZone, ByRef bLogicSuccess As Boolean) As Boolean

        FENDELIOModelClass.sClientMessageText = "" : FENDELIOModelClass.iClientMessageType = 0

        bLogicSuccess = True

        Dim dsDBData As New List(Of HZP_Zone)

        If Not IMECdb.ExecuteQuery(Of HZP_Zone)(Query.Zone_CheckExists(sSite, sZone), dsDBData, "U") Then
            dsDBData = Nothing
            Return False
        End If


        If dsDBData.Count <= 0 Then
            bLogicSuccess = False
            dsDBData = Nothing
            Return True
        End If

        Try

            ZONE.sSite = dsDBData(0).HZ_Site.ToString.Trim
            ZONE.sZone = dsDBData(0).HZ_Zone.ToString.Trim
            ZONE.sDescription = dsDBData(0).HZ_Description.ToString.Trim

            ' Any value other than exactly "N", including blank, marks a location as required.
            If dsDBData(0).HZ_LocationReqd.ToString = "N" Then
                ZONE.bLocationRequired = False
            Else
                ZONE.bLocationRequired = True
            End If

            ZONE.sDepartment = dsDBData(0).HZ_Dept.ToString.Trim

            ' Otherwise the default waste code is set to an empty string; the description below
            ' follows the same rule.
            If Not (dsDBData(0).HZ_Waste.ToString Is vbNullChar Or _
              dsDBData(0).HZ_Waste.ToString Is Nothing) Then _
              ZONE.sDefaultWasteCode = dsDBData(0).HZ_Waste.ToString.Trim Else _
              ZONE.sDefaultWasteCode = ""

            If Not (dsDBData(0).HZ_WasteDesc.ToString Is vbNullChar Or _
              dsDBData(0).HZ_WasteDesc.ToString Is Nothing) Then _
            ZONE.sDefaultWasteDesc = dsDBData(0).HZ_WasteDesc.ToString.Trim Else _
            ZONE.sDefaultWasteDesc = ""

            ' Each hazard flag becomes True only for "Y" after trimming and upper-casing. When the
            ' condition is not met, the flag keeps the value already in ZONE.
            If Not (dsDBData(0).HZ_HazOnly.ToString Is vbNullChar Or _
              dsDBData(0).HZ_HazOnly.ToString Is Nothing) Then _
              ZONE.bHazOnly = If(dsDBData(0).HZ_HazOnly.ToString.Trim.ToUpper = "Y", True, False)

            If Not (dsDBData(0).HZ_NonHazOnly.ToString Is vbNullChar Or _
              dsDBData(0).HZ_NonHazOnly.ToString Is Nothing) Then _
              ZONE.bNonHazOnly = If(dsDBData(0).HZ_NonHazOnly.ToString.Trim.ToUpper = "Y", True, False)

 
        Catch ex As Exception

            FENDELIOModelClass.sClientMessageText = ex.Message
            FENDELIOModelClass.iClientMessageType = 2

            dsDBData = Nothing
            Return False

        End Try

        dsDBData = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Returns False only on query failure. bLogicSuccess is False when there is no parameter row
    ''' or the stored symbol is blank; sUOMSymbol is left unchanged only when there is no row.
    ''' </summary>
    Function SystemParams_Retrieve_UOMSymbol_For_Kilograms(ByRef sUOMSymbol As String, ByRef bLogicSuccess As Boolean) As Boolean

        bLogicSuccess = True

        Dim dsDBData As New List(Of HZT_SysParams)

        If Not IMECdb.ExecuteQuery(Of HZT_SysParams)(Query.SystemParams_Retrieve_UOMSymbol_For_Kilograms(), dsDBData, "U") Then
            dsDBData = Nothing
            Return False
        End If

        If dsDBData.Count <= 0 Then
            bLogicSuccess = False
            dsDBData = Nothing
            Return True
        Else
            sUOMSymbol = dsDBData(0).HZ_KgUOM.ToString.Trim

            ' A blank symbol is still copied out, but it is flagged as unusable.
            If sUOMSymbol.Trim = "" Then
                bLogicSuccess = False
            End If
        End If

        dsDBData = Nothing

        Return True


    End Function

    ''' <summary>
    ''' The return value is whether the existence query ran. bRecordExists comes from RecordExist,
    ''' using the query built for waste in the unit whose lab small code differs from the one given.
    ''' </summary>
    Function StorageUnit_CheckIfAnyWasteAlreadyInUnitWithDifferentLabSmallCode(sStorageUnit As String, sLabSmallCode As String, ByRef bRecordExists As Boolean) As Boolean

        If Not IMECdb.RecordExist(Of HZP_TrackingID)(Query.StorageUnit_RetrieveAllWasteInUnitWithLabSmallCodeNotEqualToSpecified(sStorageUnit, sLabSmallCode), bRecordExists, "U") Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' True means a net quantity was computed, and WeightIsOK tells whether it is above zero. False
    ''' means a conversion lookup failed or neither conversion direction exists, with the reason in
    ''' the shared message when DisplayMsgBoxes is True. A net quantity of zero or less still
    ''' returns True, with message type 3 and WeightIsOK False.
    ''' </summary>
    Function DeductTareWeightFromWasteQty(StorageUnitTareQty As Decimal, StorageUnitTareUOM As String, _
                                          QuantityInTransUOM As Decimal, ByRef QuantityMinusTareInTransUOM As Decimal, TransUOM As String, _
                                          ByRef WeightIsOK As Boolean, Optional DisplayMsgBoxes As Boolean = True) As Boolean


        '*******************************************************************************************
        'Name:        DeductTareWeightFromWasteQty()
        '
        'Descrip:     This method takes the Tare Weight Quantity (in the Unit Tare UOM) and converts
        '             the Tare to the Transaction UOM. The method then deducts the converted Tare Qty
        '             from the Quantity in the Transaction UOM.
        '
        'Creation:    12/16/2009
        '
        'Arguments:   StorageUnitTareQty = The Tare Quantity which is specified in the Storage Unit Master.
        '             StorageUnitTareUOM = The Tare UOM which is specified in the Storage Unit Master.
        '             QuantityInTransUOM = The Quantity of Waste as specified by the User for the transaction for a specified UOM.
        '             QuantityMinusTareInTransUOM = The QuantityInTransUOM minus the Storage Unit Tare Qty which is converted to the WasteUOM.
        '             WeightIsOK = OUTPUT variable if TRUE indicates that the Qty in Trans UOM is GREATER than the Storage Unit Tare Weight.
        '                          If FALSE, then either the QtyMinusTareInTransUOM is zero or negative or one or both of the UOMs, the StorageUnitTareUOM or the TransUOM, have not been setup in the system.
        '             DisplayMsgBoxes = VALUE AREA - When TRUE, the method will display Error Messages ELSE
        '                               error messages will not be displayed to the User.
        '*******************************************************************************************


        FENDELIOModelClass.sClientMessageText = "" : FENDELIOModelClass.iClientMessageType = 0

        Dim bLogicSuccess As Boolean
        Dim s_ClientMessageText As String = ""

        Dim ConvFactor_1stUOMTo2nd As Decimal = 0
        Dim ConvFactorFoundBetweenUOMs As Boolean = False
        Dim decQtyInOriginalTransUOM As Decimal = 0

        Dim StorageUnitTareQtyInTransUOM As Decimal = 0

        WeightIsOK = False

        ' A zero tare needs no UOM handling; the entered quantity passes through unchanged.
        If StorageUnitTareQty = 0 Then
            WeightIsOK = True

            QuantityMinusTareInTransUOM = QuantityInTransUOM

            Return True

        ElseIf StorageUnitTareUOM.Trim.ToUpper <> TransUOM.Trim.ToUpper Then
            'Convert the Tare Qty to the Transaction UOM or Convert the Waste Qty to the Tare UOM so that the Tare weight can be deducted to get the actual weight to transact.

            'Can the StorageUnitTareUOM be converted to the UOM used in the WasteTransaction?
            bLogicSuccess = UOM_Can1stUOMbeConvertedTo2ndUOM(StorageUnitTareUOM, TransUOM, ConvFactor_1stUOMTo2nd, ConvFactorFoundBetweenUOMs)

            'A logic error occurred.
            If Not bLogicSuccess Then
                ' Reached when the conversion query itself failed, not merely when no conversion
                ' row exists.
                Dim sMsgText As String
                sMsgText = ResourcesOld.Tare_ERROR_ConvertingTareUOMToWasteUOM & "(" & StorageUnitTareUOM & ", " & TransUOM & ")"

                If DisplayMsgBoxes Then
                    FENDELIOModelClass.sClientMessageText = sMsgText
                    FENDELIOModelClass.iClientMessageType = 2
                End If

                Return False

                'A conversion was found from the StorageUnitTareUOM to the UOM in which the user entered the waste qty.
            ElseIf ConvFactorFoundBetweenUOMs = True Then

                'Convert the Tare Qty to the Transaction UOM.

                StorageUnitTareQtyInTransUOM = StorageUnitTareQty * ConvFactor_1stUOMTo2nd

                ' Example: a tare of 20 in the tare UOM with factor 0.5 to the transaction UOM
                ' deducts 10, so an entry of 25 leaves 15.
                QuantityMinusTareInTransUOM = QuantityInTransUOM - StorageUnitTareQtyInTransUOM

                If QuantityMinusTareInTransUOM <= 0 Then
                    'If this error occurs it means that the User performed a small enough waste qty in a transaction so after the Tare weight has been deducted the qty would go negative or to zero. The DOT 110 gallon tare can weigh up to 60 pounds It could cause this problem.

                    If DisplayMsgBoxes Then
                        ' The message receives the transaction UOM, the entered quantity, the
                        ' converted tare and the net result.
                        s_ClientMessageText = String.Format(ResourcesOld.Tare_ISSUE_WasteQtyMinusTareLessThanZero0123, TransUOM, QuantityInTransUOM, StorageUnitTareQtyInTransUOM, QuantityMinusTareInTransUOM)
                        FENDELIOModelClass.sClientMessageText = s_ClientMessageText
                        FENDELIOModelClass.iClientMessageType = 3
                    End If

                Else
                    WeightIsOK = True
                End If


                Return True

            Else

                'Convert the Waste Qty to the Tare UOM in order to get the final QtyMinusTare and convert back to the transaction Qty to use this amount in the inventory transaction.

                'Can the ShippingUOM the Client entered the Qty be converted to the Tare UOM?
                bLogicSuccess = UOM_Can1stUOMbeConvertedTo2ndUOM(TransUOM, StorageUnitTareUOM, ConvFactor_1stUOMTo2nd, ConvFactorFoundBetweenUOMs)

                ' Reverse direction, tried only when no conversion from the tare UOM to the
                ' transaction UOM exists.
                If Not bLogicSuccess Then
                    Dim sMsgText As String = ResourcesOld.Tare_ERROR_ConvertingWasteUOMToTareUOM & "(" & TransUOM & ", " & StorageUnitTareUOM & ")"

                    If DisplayMsgBoxes Then
                        FENDELIOModelClass.sClientMessageText = sMsgText
                        FENDELIOModelClass.iClientMessageType = 2
                    End If

                    Return False

                    'A conversion was found from the ShippingUOM to the UOM the client entered the waste qty.
                ElseIf ConvFactorFoundBetweenUOMs = True Then

                    'Convert the Waste Qty to the Tare UOM.

                    decQtyInOriginalTransUOM = QuantityInTransUOM * ConvFactor_1stUOMTo2nd

                    ' Example: 10 entered, with factor 2 into the tare UOM, gives 20. Minus a tare
                    ' of 5 leaves 15, and 15 / 2 = 7.5 is returned in the transaction UOM. The
                    ' sign test below uses the remainder in the tare UOM.
                    StorageUnitTareQtyInTransUOM = decQtyInOriginalTransUOM - StorageUnitTareQty

                    'Convert the Qty Minus Tare back to the TransUOM
                    QuantityMinusTareInTransUOM = StorageUnitTareQtyInTransUOM / ConvFactor_1stUOMTo2nd

                    If StorageUnitTareQtyInTransUOM <= 0 Then
                        'If this error occurs it means that the User performed a small enough waste qty in a transaction so after the Tare weight has been deducted the qty would go negative or to zero. The DOT 110 gallon tare can weigh up to 60 pounds. It could cause this problem.

                        If DisplayMsgBoxes Then
                            s_ClientMessageText = String.Format(ResourcesOld.Tare_ISSUE_WasteQtyMinusTareLessThanZero0123, TransUOM, decQtyInOriginalTransUOM, StorageUnitTareQty, StorageUnitTareQtyInTransUOM)
                            FENDELIOModelClass.sClientMessageText = s_ClientMessageText
                            FENDELIOModelClass.iClientMessageType = 3
                        End If

                    Else
                        WeightIsOK = True
                    End If

                    Return True

                    'A Conversion was not found from the Waste's Shipping UOM to the UOM the client entered the Waste Qty.
                Else
                    'An error has occurred. A conversion was not found from the ShippingUOM to the UOM the client entered the waste qty and a conversion was not found from the UOM the client entered the waste qty to the ShippingUOM.

                    Dim sMsgText As String

                    ' No conversion row exists in either direction, so the tare cannot be
                    ' deducted. The message appears only when DisplayMsgBoxes is True, but False
                    ' is returned either way and QuantityMinusTareInTransUOM is not assigned.
                    If DisplayMsgBoxes Then
                        sMsgText = String.Format(ResourcesOld.Tare_ISSUE_TareCannotBeDeductedSystemNotConfigured01, TransUOM, StorageUnitTareUOM)
                        FENDELIOModelClass.sClientMessageText = sMsgText
                        FENDELIOModelClass.iClientMessageType = 3
                    End If

                    Return False

                End If
            End If

        Else
            'Both Weights are in the same UOM so no conversion of U.O.M's is necessary.
            QuantityMinusTareInTransUOM = QuantityInTransUOM - StorageUnitTareQty

            ' Same UOM means plain subtraction: 25 − 20 = 5 passes, while 15 − 20 = −5 sets
            ' WeightIsOK False and still returns True.
            If QuantityMinusTareInTransUOM <= 0 Then
                'If this error occurs it means that the User performed a small enough waste qty in a transaction so after the Tare weight has been deducted the qty would go negative or to zero. The DOT 110 gallon tare can weigh up to 60 pounds. It could cause this problem.

                If DisplayMsgBoxes Then
                    s_ClientMessageText = String.Format(ResourcesOld.Tare_ISSUE_WasteQtyMinusTareLessThanZero0123, TransUOM, QuantityInTransUOM, StorageUnitTareQty, QuantityMinusTareInTransUOM)
                    FENDELIOModelClass.sClientMessageText = s_ClientMessageText
                    FENDELIOModelClass.iClientMessageType = 3
                End If
            Else
                WeightIsOK = True
            End If

            Return True
        End If


    End Function

    ''' <summary>
    ''' Returns False if the shipment row cannot be read or the update reports failure; otherwise
    ''' True, including when nothing needed changing.
    ''' </summary>
    Async Function Shipping_IfShippingDocumentsHaveBeenPrintedThenSetThemToBeInvalid(sShippingID As String) As Task(Of Boolean)

        Dim ShippingRow As HZP_ShippingIDs = Nothing

        mRetVal.r = cShipments.GetRow(sShippingID, ShippingRow, Nothing)

        If Not mRetVal.r.IsValid Then
            Return False
        End If

        ' Only a shipment that has been printed but not yet shipped is updated; unprinted or
        ' already shipped shipments are left as they are.
        If ShippingRow.HZ_DateTimePrinted.HasValue AndAlso Not ShippingRow.HZ_DateTimeShipped.HasValue Then

            If Not Await Update.Shipping_SetShippingDocumentationToBeInvalid(sShippingID) Then
                Return False
            End If

        End If

        Return True

    End Function

End Module
